/*
 * Runs one payment-terminal request, from an XML parameter string to a serialized response string.
 * ProcessMessage parses the request, sets the deadlines from its timeout and picks a builder by
 * action code. Each builder joins a transaction type and tagged fields with the 0x1C separator and
 * passes the text to ProcessTransaction. ProcessTransaction opens a TCP connection to the host and
 * port named in the request, sends the text and waits while ReceiveResponse callbacks, on socket
 * callback threads, gather data, skip byte-17 heartbeats and hand it to
 * ProcessTransactionResponse. ProcessTransactionResponse fills dictionaries and completion flags
 * that the waiting thread reads, ACKs partial responses with "990", and ParseBankResponse later
 * maps the dictionaries onto the response object. If no usable response arrives,
 * RecoverLastTransaction sends "91" on a fresh connection; action "29" instead pings through a
 * separate comm object.
 */
using PayLComm;
using ZenbeVia;
using BeldeTra;
using PayLTool;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.IO.Ports;
using System.Linq;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace IngenicoTETRA
{
    /// <summary>
    /// Holds the state of a single request. The response dictionaries, the current field key and
    /// the transaction flags are shared between the request thread and the async receive callbacks.
    /// No code in this class clears the dictionaries, and ProcessMessage resets the deadlines but
    /// not the flags, so a second ProcessMessage call on the same instance starts with whatever the
    /// first call left behind. Dispose clears the trace list and tears down the comm object that
    /// only the ping action creates.
    /// </summary>
    internal class RequestProcessing : IDisposable
    {
        /// <summary>
        /// Field separator (FS)
        /// </summary>
        private const char FIELD_SEPARATOR = (char)0x1C;

        /// <summary>
        /// Processing request ID
        /// </summary>
        private string REQID = Convert.ToBase64String(Encoding.ASCII.GetBytes(Guid.NewGuid().GetHashCode().ToString())).Substring(0, 5);        

        /// <summary>
        /// Message STX
        /// </summary>
        private char? MSG_STX = (char)0x02;

        /// <summary>
        /// Message ETX
        /// </summary>
        private char? MSG_ETX = (char)0x03;

        /// <summary>
        /// Message RS
        /// </summary>
        private char? MSG_RS = (char)30;

        /// <summary>
        /// FS in iso8583
        /// </summary>
        private const char FS = (char)0x1C;

        /// <summary>
        /// GS in iso8583
        /// </summary>
        private const char GS = (char)0x1D;

        /// <summary>
        /// RS in iso8583
        /// </summary>
        private const char RS = (char)0x1E;

        /// <summary>
        /// Micro trace for determining failure
        /// </summary>
        private List<KeyValuePair<DateTime, string>> _microTrace = new List<KeyValuePair<DateTime, string>>();
        
        /// <summary>
        /// Processing token ID
        /// </summary>
        public string TokenID { get; set; }

        /// <summary>
        /// Transaction start time
        /// </summary>
        private DateTime _transactionStartTime;

        /// <summary>
        /// Transaction expiration
        /// </summary>
        private DateTime _transactionExpirationTime;

        /// <summary>
        /// Transaction abort time
        /// </summary>
        private DateTime _transactionAbortTime;

        /// <summary>
        /// Contains transaction response
        /// </summary>
        private Dictionary<string, string> _responseData = new Dictionary<string, string>();

        /// <summary>
        /// Contains transaction response (emv fields)
        /// </summary>
        private Dictionary<string, string> _responseDataEMVElements = new Dictionary<string, string>();

        /// <summary>
        /// Contains transaction response (report fields)
        /// </summary>
        private Dictionary<string, string> _responseDataReportElements = new Dictionary<string, string>();

        /// <summary>
        /// Transaction status
        /// </summary>
        private string _transactionStatus = string.Empty;

        /// <summary>
        /// Communication with terminal
        /// </summary>
        private TcpClient _terminalConnection;

        /// <summary>
        /// When a receive failed following retries doing initial wait on complete
        /// </summary>
        private bool _transactionState_ReceiveFailedBeginRecovery = false;

        /// <summary>
        /// Receiving a response (no guarantee of having or not having a complete response)
        /// </summary>
        private bool _transactionState_ReceivingResponse = false;

        /// <summary>
        /// Last response time used for timing (see receive function)
        /// </summary>
        private DateTime _transactionState_LastResponseTime = DateTime.MinValue;

        /// <summary>
        /// In transaction recovery
        /// </summary>
        private bool _transactionState_RecoveringTransaction = false;

        /// <summary>
        /// Response data is complete (indicates if response parsing + evaluation should occur)
        /// </summary>
        private bool _transactionState_ResponseComplete = false;

        /// <summary>
        /// Track current field key
        /// </summary>
        private string _currentFieldKey;

        /// <summary>
        /// Receiving data
        /// </summary>
        private bool _receiving = false;

        /// <summary>
        /// Host request structure
        /// </summary>
        private ProcessorRequestParamCrDB m_strctReq = new ProcessorRequestParamCrDB();

        /// <summary>
        /// Host response structure
        /// </summary>
        private ProcessorResponseParam m_strctResp = new ProcessorResponseParam();

        /// <summary>
        /// Ack timeout in miliseconds
        /// </summary>
        private int intACKTOMiliSec = 10000;

        /// <summary>
        /// Transaction timeout in miliseconds
        /// </summary>
        private int intTransTOMiliSec = 120000;

        /// <summary>
        /// Log and proc switch (set by process execution about log or proc)
        /// </summary>
        internal int m_intLogProc;

        /// <summary>
        /// Serial port communication object
        /// </summary>
        private PinPadTerminalComm m_objComm;

        #region Process: PROCESS MAIN TERMINAL REQUEST
        /// <summary>
        /// Transaction processing.
        /// </summary>
        public string ProcessMessage(string Parameters)
        {
            // Every action handler and the deadline setup run inside this try. An exception that
            // escapes is turned into a response code and verbiage here, so the method still
            // reaches WriteTransResult and returns a serialized response.
            try
            {
                //parsing input request parameters
                m_strctReq.DeSerializeXMLRequest(Parameters);
                // CardType is cleared up front. ParseBankResponse fills it only when a card-type
                // field (tag 300) is present in the terminal response.
                m_strctResp.CardType = string.Empty;

                //set transaction timeout
                if (!int.TryParse(m_strctReq.TransTO, out intTransTOMiliSec))
                {
                    intTransTOMiliSec = 120000;
                }

                //start a timer
                _transactionStartTime = DateTime.Now;
                // The abort deadline ends the request thread's first wait and bounds the receive
                // retry after an empty read. With the default 120000 ms it falls 110 s after the
                // start.
                _transactionAbortTime = _transactionStartTime.AddMilliseconds(intTransTOMiliSec - 10000);
                // The expiration deadline comes later than the abort deadline, 118 s with the
                // default timeout. That gap is the window for the extended wait on a response
                // still arriving, for recovery connect retries, and for deciding whether a receive
                // error may still trigger recovery.
                _transactionExpirationTime = _transactionStartTime.AddMilliseconds(intTransTOMiliSec - 2000);

                // The action code selects the request builder. Purchase ("00") and refund ("10")
                // split further on the EBT flag. Each builder catches its own exceptions, so a
                // failure there sets "-1" in the builder rather than reaching the catch blocks
                // below.
                switch (m_strctReq.Action)
                {
                    case "00":
                        if (m_strctReq.IsEBT)
                        {
                            // The EBT path differs from the card path only in its third field,
                            // "0024" instead of "0020".
                            ProcessEBTPurchase();
                        }
                        else
                        {
                            ProcessPurchase();
                        }
                        break;


                    case "10":
                        if (m_strctReq.IsEBT)
                        {
                            ProcessEBTRefund();
                        }
                        else
                        {
                            ProcessRefund();
                        }
                        break;


                    case "17":
                        // Preauth ("17") sends terminal type "01" with the amount. Commit ("18")
                        // sends terminal type "02" and no amount.
                        ProcessPreauth();
                        break;


                    case "18":
                        ProcessPreauthCommit();
                        break;


                    case "30":
                        // The void builder may refuse the request itself, based on the original
                        // transaction type, before any connection is made.
                        ProcessVoid();
                        break;


                    case "29":

                        // Ping is the only action that builds m_objComm. All the other actions
                        // open their own TcpClient inside ProcessTransaction and never use this
                        // object.
                        InitComComponent();
                        if (SendPingTrans())
                        {
                            m_strctResp.ResponseCode = "0";
                        }
                        else
                        {
                            // SendPingTrans has already set "200" and "The payment terminal is not
                            // responding" on failure. This line replaces the code with "11", and
                            // that earlier verbiage stays in place.
                            m_strctResp.ResponseCode = "11";
                        }
                        break;

                    case "51":
                        ProcessBatchClose();
                        break;

                    case "58":
                        ProcessBatchAutoClose();
                        break;

                    default:
                        // An unknown action never touches the terminal. Its "-1" and message go
                        // straight into the serialized result.
                        m_strctResp.ResponseCode = "-1";
                        m_strctResp.Verbiage = "Unsupported functionality: " + m_strctReq.Action;
                        break;
                }

            }
            catch (System.Net.Sockets.SocketException Ex)
            {

                // Winsock codes 10060 (connection timed out) and 10061 (connection refused) map to
                // "200". Every other socket error reaching this catch maps to "-1", with the
                // exception message as verbiage.
                if (Ex.ErrorCode == 10060 || Ex.ErrorCode == 10061)
                {
                    m_strctResp.ResponseCode = "200";
                    m_strctResp.Verbiage = Ex.Message;
                }
                else
                {
                    m_strctResp.ResponseCode = "-1";
                    m_strctResp.Verbiage = Ex.Message;
                }
            }
            catch (Exception ex)
            {
                // Unexpected failures write the accumulated micro trace to the comm log before
                // being mapped to "-1". The trace is kept (clear is false), so later dumps repeat
                // these entries.
                DumpMicroTrace(false);
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }
            // Serializes whatever fields the handlers set, whether the path ended in success, a
            // decline or an exception.
            return WriteTransResult();

        }
        #endregion

        #region Function: Init Com Port

        /// <summary>
        /// Initiates a communication component for serial
        /// </summary>
        private void InitComComponent()
        {
            // CompType either is the literal "SERIAL" or names the TCP host. SerialPort holds the
            // COM port number in the first case and the TCP port in the second. int.Parse throws
            // if it is not numeric.
            if (m_strctReq.CompType == "SERIAL")
            {
                // The serial link is opened at 19200 baud, even parity, 7 data bits, one stop bit
                // and no handshake. Comm logging turns on only when LogComm is exactly "1".
                m_objComm = new clsSerialPortCom(int.Parse(m_strctReq.SerialPort), 19200, System.IO.Ports.Parity.Even, 7, System.IO.Ports.StopBits.One, Handshake.None)
                {
                    LogComm = m_strctReq.LogComm == "1",
                    HonorECRI_LRC = true
                };
            }
            else
            {
                // The TCP client receives the same host and port values that ProcessTransaction
                // later uses for its own TcpClient. Its filter character is byte 17, the same
                // heartbeat byte that ReceiveState strips.
                m_objComm = new PayLComm.TCPComClient(m_strctReq.CompType, int.Parse(m_strctReq.SerialPort))
                {
                    //set the filter char (sent in heartbeat)
                    FilterChar = Convert.ToChar(17),
                };

                //for header processing, set STX/ETX to null
                MSG_STX = null;
                // Because STX and ETX are nulled here, SendPingTrans passes null framing
                // characters to the package and to the receive call whenever the link is TCP.
                MSG_ETX = null;
            }
        }
        #endregion

        #region Function: Write Result

        /// <summary>
        /// Sets output parameters
        /// </summary>
        private string WriteTransResult()
        {
            // Serialization is left to the response type. This method adds no fields of its own.
            return m_strctResp.SerializeResponse();
        }
        #endregion

        #region Function: DO AUTHORIZATION ONLY
        /// <summary>
        /// Authorization only, no completion
        /// </summary>
        private void ProcessAuthorizationOnly()
        {
            string strReqBuf = string.Empty;
            try
            {
                // Builds a request that carries only the transaction type "07", plus the invoice
                // field when the program-wide invoice setting is on. No amount is sent.
                var requestData = new List<string>()
                {
                    //transaction type = '07'
                    "07"
                };

                if (Program.UseInvoiceNumberForTransactions)
                {
                    requestData.Add("004" + m_strctReq.InvoiceNumber);
                }


                // Fields are joined with the 0x1C separator. For example, type "07" with invoice
                // "55" gives "07", then FS, then "00455".
                strReqBuf = string.Join(FIELD_SEPARATOR.ToString(), requestData);


                CommSendReceive(strReqBuf, true);

            }
            catch (Exception Ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = Ex.Message;
            }
        }
        #endregion

        #region Function: PROCESS BATCH CLOSE
        /// <summary>
        /// Processes a batch close
        /// </summary>
        private void ProcessBatchClose()
        {
            string strReqBuf = string.Empty;
            try
            {
                // A one-element array joins to just "20", with no separator, so the batch close
                // request is the bare two-character type.
                strReqBuf = string.Join(FIELD_SEPARATOR.ToString(), new string[]
                {
                    "20"
                });

                CommSendReceive(strReqBuf, true);

            }
            catch (Exception Ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = Ex.Message;
            }
        }
        #endregion

        #region Function: PROCESS BATCH AUTO CLOSE
        /// <summary>
        /// Processes a batch auto close
        /// </summary>
        private void ProcessBatchAutoClose()
        {
            string strReqBuf = string.Empty;
            try
            {
                // Same shape as batch close, but with type "21". The response side treats actions
                // "51" and "58" specially when deciding whether to ACK.
                strReqBuf = string.Join(FIELD_SEPARATOR.ToString(), new string[]
                {
                    "21"
                });

                CommSendReceive(strReqBuf, true);

            }
            catch (Exception Ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = Ex.Message;
            }
        }
        #endregion

        #region Function: PROCESS EBT PURCHASE
        /// <summary>
        /// Process EBT purchase
        /// </summary>
        private void ProcessEBTPurchase()
        {
            string strReqBuf = string.Empty;
            try
            {
                // The amount is parsed as a whole integer and its sign is dropped. "-1250" becomes
                // field "0011250", and a value such as "12.50" makes int.Parse throw, which the
                // catch below turns into "-1".
                var requestData = new List<string>()
                {   
                   "00",
                   "001" + Math.Abs(int.Parse(m_strctReq.Amount)).ToString(),
                   "0024"
                };
                // Program.UseInvoiceNumberForTransactions is a process-wide switch. When it is
                // off, the terminal receives no invoice field.
                if (Program.UseInvoiceNumberForTransactions)
                {
                    requestData.Add("004" + m_strctReq.InvoiceNumber);
                }

                // With amount "1250", the setting on and invoice "77", the buffer is "00" FS
                // "0011250" FS "0024" FS "00477".
                strReqBuf = string.Join(FIELD_SEPARATOR.ToString(), requestData);
                
                CommSendReceive(strReqBuf, true);

            }
            catch (Exception Ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = Ex.Message;
            }
        }
        #endregion

        #region Function: PROCESS EBT REFUND
        /// <summary>
        /// EBT refund processing (all optional fields are off)
        /// </summary>
        private void ProcessEBTRefund()
        {
            string strReqBuf = string.Empty;
            try
            {
                // EBT refund uses the same type "03" as the card refund. Only the third field,
                // "0024" versus "0020", tells the two requests apart.
                var requestData = new List<string>()
                {
                    //transaction type = '03'
                    "03",
                     "001" + Math.Abs(int.Parse(m_strctReq.Amount)).ToString(),
                      "0024"
                };
               
                if (Program.UseInvoiceNumberForTransactions)
                {
                    requestData.Add("004" + m_strctReq.InvoiceNumber);
                }


                strReqBuf = string.Join(FIELD_SEPARATOR.ToString(), requestData);

                CommSendReceive(strReqBuf, true);
            }
            catch (Exception Ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = Ex.Message;
            }
        }
        #endregion

        #region Function: PROCESS PREAUTH
        /// <summary>
        /// Preauth processing
        /// </summary>
        private void ProcessPreauth()
        {
            string strReqBuf = string.Empty;
            try
            {
                // Preauth carries the amount but none of the third fields that purchase and refund
                // add.
                var requestData = new List<string>()
                {
                    //transaction type = '01' 
                    "01",
                    "001" + Math.Abs(int.Parse(m_strctReq.Amount)).ToString(),                   
                };

                if (Program.UseInvoiceNumberForTransactions)
                {
                    requestData.Add("004" + m_strctReq.InvoiceNumber);
                }

                strReqBuf = string.Join(FIELD_SEPARATOR.ToString(), requestData);

                CommSendReceive(strReqBuf, true);
            }
            catch (Exception Ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = Ex.Message;
            }
        }
        #endregion

        #region Function: PROCESS PREAUTH COMMIT
        /// <summary>
        /// Preauth commit processing
        /// </summary>
        private void ProcessPreauthCommit()
        {
            string strReqBuf = string.Empty;
            try
            {                
                // The commit carries no amount. When invoices are enabled it references the
                // original invoice through OrigInvNum, not the request's own InvoiceNumber.
                var requestData = new List<string>()
                {
                    //transaction type = '02'
                    "02"                   
                };

                if (Program.UseInvoiceNumberForTransactions)
                {
                    requestData.Add("004" + m_strctReq.OrigInvNum);
                }

                strReqBuf = string.Join(FIELD_SEPARATOR.ToString(), requestData);

                CommSendReceive(strReqBuf, true);
            }

            catch (Exception Ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = Ex.Message;
            }
        }
        #endregion

        #region Function: PROCESS PURCHASE
        /// <summary>
        /// Purchase processing (all optional fields are off)
        /// </summary>
        private void ProcessPurchase()
        {
            string strReqBuf = string.Empty;
            try
            {
                // Card purchase: type "00", the unsigned amount under tag "001", the fixed field
                // "0020" and optionally the invoice.
                var requestData = new List<string>()
                {
                    //transaction type = '00'
                    "00",
                    "001" + Math.Abs(int.Parse(m_strctReq.Amount)).ToString(),
                    "0020"
                };

                if (Program.UseInvoiceNumberForTransactions)
                {
                    requestData.Add("004" + m_strctReq.InvoiceNumber);
                }

                strReqBuf = string.Join(FIELD_SEPARATOR.ToString(), requestData);

                CommSendReceive(strReqBuf, true);
            }
            catch (Exception Ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = Ex.Message;
            }
        }
        #endregion

        #region Function: PROCESS REFUND
        /// <summary>
        /// Refund processing (all optional fields are off)
        /// </summary>
        private void ProcessRefund()
        {
            string strReqBuf = string.Empty;
            try
            {
                // Card refund: the same layout as purchase, with type "03".
                var requestData = new List<string>()
                {
                    //transaction type = '03'
                    "03",
                    "001" + Math.Abs(int.Parse(m_strctReq.Amount)).ToString(),
                     "0020"
                };

                if (Program.UseInvoiceNumberForTransactions)
                {
                    requestData.Add("004" + m_strctReq.InvoiceNumber);
                }

                strReqBuf = string.Join(FIELD_SEPARATOR.ToString(), requestData);

                CommSendReceive(strReqBuf, true);
            }
            catch (Exception Ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = Ex.Message;
            }
        }
        #endregion

        #region Function: PROCESS VOID
        /// <summary>
        /// Void processing
        /// </summary>
        private void ProcessVoid()
        {
            string strReqBuf = string.Empty;
            try
            {
                // An empty or null original type passes this check, as do "00" and "10". Any other
                // value, for example "17", ends the void here with "-1" before any connection is
                // made.
                if (!(m_strctReq.VoidOrigTransType == "00" ||
                        m_strctReq.VoidOrigTransType == "10") &&
                            !string.IsNullOrEmpty(m_strctReq.VoidOrigTransType))
                {
                    m_strctResp.ResponseCode = "-1";
                    m_strctResp.Verbiage = "Void is not supported for the original transaction type";

                    return;
                }

                var requestData = new List<string>()
                {
                    //transaction type = '05'
                    "05"
                };

                // The original invoice is preferred. The auth code, under tag "005", is used only
                // when no invoice is given.
                if (!string.IsNullOrEmpty(m_strctReq.VoidOrigInvoiceNo))
                {
                    requestData.Add("004" + m_strctReq.VoidOrigInvoiceNo);
                }
                else if (!string.IsNullOrEmpty(m_strctReq.VoidOrigAthCode))
                {
                    requestData.Add("005" + m_strctReq.VoidOrigAthCode);
                }                                        
                else
                {
                    // When neither identifier is set, the appended element is the null or empty
                    // invoice value. string.Join treats null as empty, so the buffer becomes "05"
                    // followed by a bare FS.
                    requestData.Add(m_strctReq.VoidOrigInvoiceNo);
                }


                strReqBuf = string.Join(FIELD_SEPARATOR.ToString(), requestData);

                CommSendReceive(strReqBuf, true);
            }
            catch (Exception Ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = Ex.Message;
            }
        }
        #endregion

        #region Function: COMM Send & Receive

        /// <summary>
        /// Sends and receives data
        /// </summary>
        private void CommSendReceive(string strTaskMsg, bool boolGetResponse)
        {
            // Every builder reaches the terminal through this call. ProcessTransaction performs
            // the whole connect, send, wait, parse and recovery cycle and writes its results into
            // m_strctResp.
            ProcessTransaction(strTaskMsg);            
        }

        #endregion

        #region Function: Prcocess Multiple Transactions
        /// <summary>
        /// EBT & DC/CC
        /// </summary>
        private bool ParseFinalResponse(ref string[] arrMultiTransInfo)
        {
            // The response parts are concatenated first, so the checks below see the whole message
            // regardless of how it was split.
            string strConcatResp = "";
            for (int i = 0; i < arrMultiTransInfo.Length; i++)
            {
                strConcatResp = strConcatResp + arrMultiTransInfo[i];
            }

            // A message ending in "120" or "130" collapses the array to that three-character tail,
            // and the method returns true.
            if (strConcatResp.EndsWith("120") || strConcatResp.EndsWith("130"))
            {
                Array.Resize(ref arrMultiTransInfo, 1);
                arrMultiTransInfo[0] = strConcatResp.Substring(strConcatResp.Length - 3);
                return true;
            }
            else
            {
                // The method looks for the last FS followed by "100" and requires a "0" just
                // before the FS. For "xx000" FS "1001", the FS is at index 5 and the result keeps
                // "000" FS "1001", starting three characters before the FS.
                int intPos = strConcatResp.LastIndexOf(Convert.ToString(FIELD_SEPARATOR) + "100");
                if (intPos > 0 && strConcatResp.Substring(intPos - 1, 1) == "0")
                {
                    Array.Resize(ref arrMultiTransInfo, 1);
                    arrMultiTransInfo[0] = strConcatResp.Substring(intPos - 3);
                    return true;
                }
                else
                {
                    return false;
                }
            }
        }
        #endregion

        #region SubFunction: Ping Server

        /// <summary>
        /// Pings the terminal
        /// </summary>
        private bool SendPingTrans()
        {
            // Sends a fixed "000010" package and counts the terminal as alive only if it replies
            // with more than two characters starting with "30". On success, the caller sets
            // response code "0".
            bool boolRetVal = false;
            string strRecBuf = "";

            // make sure reports go out 
            try
            {
                // The last argument tells the package whether it is being built for the serial
                // link. STX and ETX are null here when InitComComponent chose TCP.
                var emptyBatch = new PinPadTerminalComm.TXPackageParam(
                        MSG_STX,
                        MSG_ETX,
                        "000010",
                        m_strctReq.CompType == "SERIAL");

                try
                {
                    // A failed send is swallowed so that the receive below still runs. A reply
                    // that arrives anyway can still count as success.
                    m_objComm.SendData(emptyBatch, 1000);
                }
                catch { }

                //uses different method without heartbeat support
                m_objComm.ReceiveFrameData(ref strRecBuf, MSG_STX, MSG_ETX, m_strctReq.CompType == "SERIAL", 3000, 200);

                // Both the null check and the length check must pass. A two-character reply such
                // as "30" on its own is not treated as success.
                if (strRecBuf != null && strRecBuf.Length > 2)
                {
                    if (strRecBuf.Substring(0, 2) == "30")
                    {
                        boolRetVal = true;

                        // After a successful ping the thread pauses one second before returning.
                        Thread.Sleep(1000);
                    }
                }
               
            }
            catch { }
            //handle error
            if (!boolRetVal)
            {
                // Any failure, including exceptions swallowed above, ends here. ProcessMessage
                // then replaces this "200" with "11" but keeps this verbiage.
                m_strctResp.ResponseCode = "200";
                m_strctResp.Verbiage = "The payment terminal is not responding";                
                return false;
            }
            else
            {
                return true;
            }
        }
        #endregion

        #region SubFunction: Parse Error Code

        /// <summary>
        /// Gets the error code as verbiage for easy presentment
        /// </summary>
        private string ParseError(string strErrorCode, string strHostMsg)
        {
            // Maps the terminal status codes shared with the TransStatus helpers to display text.
            // Unlisted codes fall back to the host's own text, and failing that to a generic
            // message.
            switch (strErrorCode)
            {
                case "10": return "Decline By Card Online";
                case "11": return "Communication Error";
                case "12": return "Cancelled by User";
                case "13": return "Timed out on User Input";
                case "14": return "Transaction not completed";
                case "15": return "Batch Empty";
                case "16": return "Declined by Merchant";
                case "30": return "Invalid ECR/PC Parameter";
                case "95": return "Terminal busy";
                default:
                    if (!string.IsNullOrEmpty(strHostMsg))
                    {
                        return strHostMsg;
                    }
                    // For example, code "42" with an empty host message yields "Unknown error code
                    // 42".
                    return $"Unknown error code {strErrorCode}";
            }
        }
        #endregion

        #region Function: Trans Response Status

        /// <summary>
        /// Determines if a status of the transaction is approved
        /// </summary>
        /// <param name="strStatus">Transaction status</param>
        private bool TransStatusIsApproved(string strStatus)
        {
            // Besides answering the question, this marks the response as a partial approval when
            // the status is "01". The flag is only ever set here, never cleared.
            if (strStatus == "01")
            {
                m_strctResp.IsPartialApproval = true;
            }

            return (strStatus == "00" || strStatus == "01");
        }

        /// <summary>
        /// Determines if the transaction status is declined
        /// </summary>
        /// <param name="strStatus">Transaction status</param>
        private bool TransStatusIsDeclined(string strStatus)
        {
            // Only "10" and "16" count as declines. ParseBankResponse maps them to response code
            // "303".
            return (strStatus == "10" || strStatus == "16");
        }

        /// <summary>
        /// Determines if the status is not complete
        /// </summary>
        /// <param name="strStatus">Transaction status</param>
        private bool TransStatusIsNotComplete(string strStatus)
        {
            // These statuses end the transaction without approval or decline. ParseBankResponse
            // passes the status itself through as the response code.
            return (strStatus == "11" ||
                strStatus == "12" ||
                strStatus == "13" ||
                strStatus == "14" ||
                strStatus == "15" ||
                strStatus == "30" ||
                strStatus == "95");
        }

        #endregion

        #region SubFunction: Parse and Write the response bank message

        /// <summary>
        /// Build terminal response
        /// </summary>
        private void ParseBankResponse()
        {
            // Runs on the request thread after the wait loop ends. It reads the tag-to-value
            // dictionary built by ProcessTransactionResponse, plus the report-element dictionary,
            // and derives the final response code from _transactionStatus.
            PayLLogger.WriteCommMsg("Beginning parsing of terminal response");

            string strCardType = string.Empty;
            string strHostRespText = string.Empty;

            try
            {
                // Each key is the three-character tag and each value is the rest of the field.
                // Tags not listed in the switch are ignored.
                foreach (var kv in _responseData)
                {
                    string msgField = kv.Key;
                    string msgData = kv.Value;

                    switch (msgField)
                    {
                        #region Request Frame (101-199)
                        case "101":
                            // Tag 101 is stored as it arrives. The approval decision below is
                            // based on _transactionStatus and falls back to this value only in its
                            // fourth branch.
                            m_strctResp.TransStatus = msgData;
                            break;

                        case "102":                            
                            try
                            {
                                // Six digits in yyMMdd form are rewritten as dd/MM/yyyy.
                                m_strctResp.TransDate = DateTime.ParseExact(msgData, "yyMMdd", null).ToString("dd/MM/yyyy");
                            }
                            catch
                            {
                                // When the value is not a valid yyMMdd date, slashes are inserted
                                // after its second and fourth characters instead: "ABCDEF" becomes
                                // "AB/CD/EF".
                                m_strctResp.TransDate = msgData.Insert(2, "/").Insert(5, "/");
                            }
                            break;

                        case "103":                            
                            try
                            {
                                // Colons are inserted to form HH:mm:ss before parsing, for example
                                // "143005" becomes "14:30:05". The result is printed with the
                                // culture's short time format.
                                m_strctResp.TransTime = DateTime.ParseExact(msgData.Insert(2, ":").Insert(5, ":"), "HH:mm:ss", null).ToShortTimeString();
                            }
                            catch
                            {
                                // An unparsable value such as "996000" is kept as "99:60:00".
                                m_strctResp.TransTime = msgData.Insert(2, ":").Insert(5, ":");
                            }
                            break;

                        case "105":
                            m_strctResp.Tip = msgData;
                            break;

                        case "107":
                            m_strctResp.Surcharge = msgData;
                            break;

                        case "109":
                            m_strctResp.ApprovedAmount = msgData;
                            break;

                        case "110":
                            m_strctResp.InvoiceNo = msgData;
                            break;

                        case "112":
                            m_strctResp.TermRefNo = msgData;
                            break;

                        case "113":
                            m_strctResp.SequenceNumber = msgData;
                            break;


                        #endregion


                        #region Response Frame (300-499)
                        case "300":
                            // The card type is held locally until all fields are read, so it can
                            // be resolved once after the loop.
                            strCardType = msgData;
                            break;

                        case "301":
                            m_strctResp.CustomerCardDescription = msgData;
                            break;

                        case "302":
                            m_strctResp.CardNumber = msgData;
                            break;

                        case "303":
                            // Language codes "0" and "1" map to ENG and FRA. Anything else becomes
                            // an empty string.
                            m_strctResp.Language = ParseLanguage(msgData);
                            break;

                        case "304":
                            m_strctResp.CustomerName = msgData;
                            break;

                        case "305":
                            m_strctResp.Account = msgData;
                            break;

                        case "306":
                            // The entry-mode digit becomes a short letter code, and unknown digits
                            // become "O".
                            m_strctResp.CardEntryMode = ResolveCardEntryMode(msgData);
                            break;

                        case "308":
                            m_strctResp.EmvAid = msgData;
                            break;

                        case "309":
                            m_strctResp.EmvTvr = msgData;
                            break;

                        case "310":
                            m_strctResp.EmvTsi = msgData;
                            break;

                        case "311":
                            m_strctResp.EmvName = msgData;
                            break;

                        case "312":
                            // Values "0" and "1" give SignatureReq "False", and every other value
                            // gives "True". The raw value is also kept as CvmResult.
                            if (msgData == "0")
                            {
                                m_strctResp.SignatureReq = "False";
                            }
                            else if (msgData == "1")
                            {
                                m_strctResp.SignatureReq = "False";
                            }
                            else if (msgData == "3")
                            {
                                m_strctResp.SignatureReq = "True";
                            }
                            else
                            {
                                m_strctResp.SignatureReq = "True";
                            }
                            m_strctResp.CvmResult = msgData;
                            break;

                        case "317":
                            m_strctResp.EMVTcd = msgData;
                            break;


                        case "400":
                            m_strctResp.AuthCode = msgData;
                            break;

                        case "401":
                            // Tag 401 writes straight into ResponseCode. The status checks after
                            // the loop may still overwrite it.
                            m_strctResp.ResponseCode = msgData;
                            break;

                        case "402":
                            // The host text is kept locally as well, so ParseError can fall back
                            // to it when the status code is not one it recognises.
                            strHostRespText = msgData;
                            m_strctResp.HostRespText = msgData;
                            break;

                        case "403":
                            m_strctResp.HostRespCode = msgData;
                            break;

                        case "404":
                            m_strctResp.DebitRRN = msgData;
                            break;

                        case "406":
                            m_strctResp.Trace = msgData;
                            break;
                            #endregion


                            #region batch upload and verification data
                        case "500":
                            m_strctResp.BatchNo = msgData;
                            break;

                        case "601":
                            m_strctResp.TerminalID = msgData;
                            break;

                        case "602":
                            m_strctResp.MerchantID = msgData;
                            break;

                        case "700":
                        case "701":
                        case "702":
                        case "703":
                        case "704":
                        case "705":
                        case "706":
                            // Each receipt line is added with a leading "|". If Header starts null
                            // or empty, lines "A" and "B" produce "|A|B", in the order the
                            // dictionary enumerates them.
                            m_strctResp.Header = $"{m_strctResp.Header}|{msgData}";
                            break;

                        case "707":
                        case "708":
                        case "709":
                        case "710":
                        case "711":
                        case "712":
                        case "713":
                            // Footer lines follow the same pipe-prefixed concatenation as the
                            // header.
                            m_strctResp.Footer = $"{m_strctResp.Footer}|{msgData}";
                            break;

                        case "714":
                        case "715":
                        case "716":
                        case "717":
                        case "718":
                        case "719":
                            m_strctResp.MerchantEndorse = $"{m_strctResp.MerchantEndorse}|{msgData}";
                            break;


                        case "720":
                        case "721":
                        case "722":
                        case "723":
                        case "724":
                        case "725":
                            m_strctResp.CustomerEndorse = $"{m_strctResp.CustomerEndorse}|{msgData}";
                            break;

                        case "733":
                            // Tag 733 is copied to both the customer and the merchant host-status
                            // fields.
                            m_strctResp.HostStatusCust = msgData;
                            m_strctResp.HostStatusMerch = msgData;
                            break;
                            #endregion


                    }
                }

                //resolve card type
                if (!string.IsNullOrWhiteSpace(strCardType))
                {
                    // The card number is passed in as well, but the card type is decided by the
                    // type code alone.
                    m_strctResp.CardType = ParseCardType(strCardType, m_strctResp.CardNumber);
                }
                else
                {
                    // With no card type, an incomplete status is mapped here already. The same
                    // mapping runs again in the status chain below.
                    if (TransStatusIsNotComplete(_transactionStatus))
                    {
                        m_strctResp.ResponseCode = _transactionStatus;
                        m_strctResp.Verbiage = ParseError(_transactionStatus, strHostRespText);
                    }
                }


                //see if the report data is available
                if (_responseDataReportElements.ContainsKey("SignatureData"))
                {
                    // "SignatureData" is preferred, and "SignatureData000" is used only when the
                    // first key is missing. Either one is tagged as a bitmap. The data was
                    // accumulated by appending 933 chunks in ProcessTransactionResponse.
                    m_strctResp.MimeType = "image/bmp";
                    m_strctResp.Signature = _responseDataReportElements["SignatureData"];
                }
                else if (_responseDataReportElements.ContainsKey("SignatureData000")) //fall back go not bitmap instance
                {
                    m_strctResp.MimeType = "image/bmp";
                    m_strctResp.Signature = _responseDataReportElements["SignatureData000"];
                }






                // The status chain is checked in order: approved gives "0", declined gives "303",
                // incomplete passes the status through, a non-approved tag 101 is passed through
                // with MoveToFailure, and anything else keeps any existing code or becomes "11".
                if (TransStatusIsApproved(_transactionStatus))
                {
                    m_strctResp.ResponseCode = "0";
                }

                else if (TransStatusIsDeclined(_transactionStatus))
                {
                    m_strctResp.ResponseCode = "303";
                    m_strctResp.Verbiage = ParseError(_transactionStatus, strHostRespText);
                }

                else if (TransStatusIsNotComplete(_transactionStatus))
                {
                    m_strctResp.ResponseCode = _transactionStatus;
                    m_strctResp.Verbiage = ParseError(_transactionStatus, strHostRespText);
                }

                else if (!string.IsNullOrEmpty(m_strctResp.TransStatus) && m_strctResp.TransStatus != "00" && m_strctResp.TransStatus != "01")
                {
                    // This branch is reached only when _transactionStatus matched none of the
                    // known sets but tag 101 held some other non-empty value.
                    m_strctResp.ResponseCode = m_strctResp.TransStatus;
                    m_strctResp.MoveToFailure();
                }
                else
                {
                    if (string.IsNullOrEmpty(m_strctResp.ResponseCode))
                    {

                        // No status and no earlier code, as when nothing was received, results in
                        // "11".
                        m_strctResp.ResponseCode = "11";
                        
                    }
                }
            }

            catch
            {
                // Exceptions propagate to ProcessTransaction's general catch, which reports a
                // communication error and can start recovery.
                throw;
            }
        }
        #endregion

        #region SubFunction: Parse and Write the response bank message (obsolete

        /// <summary>
        /// Parse HOST response message. This method is kept for historical purposes. There is an updated version
        /// of thi twhich tracks microstate
        /// </summary>
        /// <param name="strRespData">Response frames</param>
        [Obsolete("This method is no longer used, use ParseBankResponse()", true)]
        private void ParseBankResponse(string[] strRespData)
        {
            // Marked obsolete with error set to true, so any reference to this overload fails to
            // compile. It parses raw FS-split frames directly rather than the dictionaries.
            string strCardType = string.Empty;
            string strHostRespText = string.Empty;
            string strHeader = string.Empty;
            string strMoreFieldMessage = string.Empty;
            string[] strSignature = new string[8];

            string[] arrRespMsgFields;
            int intField;
            try
            {
                #region v1 version

                // A response consisting of the single frame "170" is reported as a missing or
                // already completed preauth.
                if (strRespData.Length == 1 && strRespData[0] == "170")
                {
                    m_strctResp.ResponseCode = "-1";
                    m_strctResp.Verbiage = "Preauth does not exist or is already completed";
                    return;
                }

                for (int jIdx = 0; jIdx <= strRespData.Length - 1; jIdx++)
                {
                    // The header is saved and cleared for each frame, then restored below when the
                    // frame adds no header lines of its own.
                    strHeader = m_strctResp.Header;
                    m_strctResp.Header = string.Empty;
                    // Field 0 of each frame is not treated as a tag. The tag loop starts at index
                    // 1 and reads the first three characters of each field.
                    arrRespMsgFields = strRespData[jIdx].Split(FIELD_SEPARATOR);
                    if (arrRespMsgFields[jIdx].Length >= 2)
                    {
                        strMoreFieldMessage = arrRespMsgFields[jIdx].Substring(0, 2).Trim();
                    }
                    for (intField = 1; intField <= arrRespMsgFields.Length - 1; intField++)
                    {
                        switch (arrRespMsgFields[intField].Substring(0, 3))
                        {
                            case "101":
                                m_strctResp.TransStatus = arrRespMsgFields[intField].Substring(3).Trim();
                                break;

                            case "102":
                                try
                                {
                                    // This version reads the date as MM/dd/yy and prints it with
                                    // the culture's short date format, unlike the yyMMdd handling
                                    // in the current parser.
                                    m_strctResp.TransDate = DateTime.ParseExact(arrRespMsgFields[intField].Substring(3).Trim().Insert(2, "/").Insert(5, "/"), "MM/dd/yy", null).ToShortDateString();
                                }
                                catch
                                {
                                    m_strctResp.TransDate = arrRespMsgFields[intField].Substring(3).Trim().Insert(2, "/").Insert(5, "/");
                                }
                                break;

                            case "103":
                                try
                                {
                                    // Here the time is printed back as HHmmss, without separators.
                                    m_strctResp.TransTime = DateTime.ParseExact(arrRespMsgFields[intField].Substring(3).Trim().Insert(2, ":").Insert(5, ":"), "HH:mm:ss", null).ToString("HHmmss");
                                }
                                catch
                                {
                                    m_strctResp.TransTime = arrRespMsgFields[intField].Substring(3).Trim().Insert(2, ":").Insert(5, ":");
                                }
                                break;

                            case "105":
                                m_strctResp.Tip = arrRespMsgFields[intField].Substring(3).Trim();
                                break;

                            case "107":
                                m_strctResp.Surcharge = arrRespMsgFields[intField].Substring(3).Trim();
                                break;

                            case "109":
                                m_strctResp.ApprovedAmount = arrRespMsgFields[intField].Substring(3).Trim();
                                break;

                            case "110":
                                m_strctResp.InvoiceNo = arrRespMsgFields[intField].Substring(3).Trim();
                                break;

                            case "112":
                                m_strctResp.TermRefNo = arrRespMsgFields[intField].Substring(3).Trim();
                                break;

                            case "113":
                                m_strctResp.SequenceNumber = arrRespMsgFields[intField].Substring(3).Trim();
                                break;

                            case "300":
                                strCardType = arrRespMsgFields[intField].Substring(3).Trim();
                                break;

                            case "301":
                                m_strctResp.CustomerCardDescription = arrRespMsgFields[intField].Substring(3).Trim();
                                break;

                            case "302":
                                m_strctResp.CardNumber = arrRespMsgFields[intField].Substring(3).Trim();
                                break;

                            case "303":
                                m_strctResp.Language = ParseLanguage(arrRespMsgFields[intField].Substring(3).Trim());
                                break;

                            case "304":
                                m_strctResp.CustomerName = arrRespMsgFields[intField].Substring(3).Trim();
                                break;

                            case "305":
                                m_strctResp.Account = arrRespMsgFields[intField].Substring(3).Trim();
                                break;

                            case "306":
                                m_strctResp.CardEntryMode = ResolveCardEntryMode(arrRespMsgFields[intField].Substring(3).Trim());
                                break;

                            case "308":
                                m_strctResp.EmvAid = arrRespMsgFields[intField].Substring(3).Trim();
                                break;

                            case "309":
                                m_strctResp.EmvTvr = arrRespMsgFields[intField].Substring(3).Trim();
                                break;

                            case "310":
                                m_strctResp.EmvTsi = arrRespMsgFields[intField].Substring(3).Trim();
                                break;

                            case "311":
                                m_strctResp.EmvName = arrRespMsgFields[intField].Substring(3).Trim();
                                break;

                            case "312":
                                if (arrRespMsgFields[intField].Substring(3).Trim() == "0")
                                {
                                    m_strctResp.SignatureReq = "False";
                                }
                                else if (arrRespMsgFields[intField].Substring(3).Trim() == "1")
                                {
                                    m_strctResp.SignatureReq = "False";
                                }
                                else if (arrRespMsgFields[intField].Substring(3).Trim() == "3")
                                {
                                    m_strctResp.SignatureReq = "True";
                                }
                                else
                                {
                                    m_strctResp.SignatureReq = "True";
                                }
                                m_strctResp.CvmResult = arrRespMsgFields[intField].Substring(3).Trim();
                                break;

                            case "316":
                                m_strctResp.EMVTC = arrRespMsgFields[intField].Substring(3).Trim();
                                break;

                            case "317":
                                m_strctResp.EMVTcd = arrRespMsgFields[intField].Substring(3).Trim();
                                break;

                            case "318":
                                m_strctResp.EMVRFIDTTQ = arrRespMsgFields[intField].Substring(3).Trim();
                                break;

                            case "319":
                                m_strctResp.EMVAc = arrRespMsgFields[intField].Substring(3).Trim();
                                break;

                            case "400":
                                m_strctResp.AuthCode = arrRespMsgFields[intField].Substring(3).Trim();
                                break;

                            case "401":
                                m_strctResp.HostRespCode = arrRespMsgFields[intField].Substring(3).Trim();
                                break;

                            case "402":
                                strHostRespText = arrRespMsgFields[intField].Substring(3).Trim();
                                m_strctResp.HostRespText = arrRespMsgFields[intField].Substring(3).Trim();
                                break;

                            case "403":
                                m_strctResp.HostISOCode = arrRespMsgFields[intField].Substring(3).Trim();
                                break;

                            case "404":
                                m_strctResp.DebitRRN = arrRespMsgFields[intField].Substring(3).Trim();
                                break;

                            case "406":
                                m_strctResp.Trace = arrRespMsgFields[intField].Substring(3).Trim();
                                break;

                            case "408":
                                m_strctResp.CVDResponse = arrRespMsgFields[intField].Substring(3).Trim();
                                break;

                            case "500":
                                m_strctResp.BatchNo = arrRespMsgFields[intField].Substring(3).Trim();
                                break;

                            case "600":
                                m_strctResp.Demo = arrRespMsgFields[intField].Substring(3).Trim() == "1";
                                break;

                            case "601":
                                m_strctResp.TerminalID = arrRespMsgFields[intField].Substring(3).Trim();
                                break;

                            case "602":
                                m_strctResp.MerchantID = arrRespMsgFields[intField].Substring(3).Trim();
                                break;

                            case "700":
                            case "701":
                            case "702":
                            case "703":
                            case "704":
                            case "705":
                            case "706":
                                m_strctResp.Header = m_strctResp.Header + "|" + arrRespMsgFields[intField].Substring(3).Trim();
                                break;

                            case "707":
                            case "708":
                            case "709":
                            case "710":
                            case "711":
                            case "712":
                            case "713":
                                m_strctResp.Footer = m_strctResp.Footer + "|" + arrRespMsgFields[intField].Substring(3).Trim();
                                break;

                            case "714":
                            case "715":
                            case "716":
                            case "717":
                            case "718":
                            case "719":
                                m_strctResp.MerchantEndorse = m_strctResp.MerchantEndorse + "|" + arrRespMsgFields[intField].Substring(3).Trim();
                                break;

                            case "720":
                            case "721":
                            case "722":
                            case "723":
                            case "724":
                            case "725":
                                m_strctResp.CustomerEndorse = m_strctResp.CustomerEndorse + "|" + arrRespMsgFields[intField].Substring(3).Trim();
                                break;

                            case "900":
                                // Signature chunks 1 to 8 are recognised by a nine-character
                                // prefix, then GS, then "933". The data starts after those 13
                                // characters.
                                if (arrRespMsgFields[intField].StartsWith("900900108" + GS + "933"))
                                {
                                    // A trailing "000" is removed from each chunk before the
                                    // chunks are joined.
                                    strSignature[0] = arrRespMsgFields[intField].Substring(13).Trim();
                                    if (strSignature[0].EndsWith("000"))
                                    {
                                        strSignature[0] = strSignature[0].Substring(0, strSignature[0].Length - 3);
                                    }
                                }
                                else if (arrRespMsgFields[intField].StartsWith("900900208" + GS + "933"))
                                {
                                    strSignature[1] = arrRespMsgFields[intField].Substring(13).Trim();
                                    if (strSignature[1].EndsWith("000"))
                                    {
                                        strSignature[1] = strSignature[1].Substring(0, strSignature[1].Length - 3);
                                    }
                                }
                                else if (arrRespMsgFields[intField].StartsWith("900900308" + GS + "933"))
                                {
                                    strSignature[2] = arrRespMsgFields[intField].Substring(13).Trim();
                                    if (strSignature[2].EndsWith("000"))
                                    {
                                        strSignature[2] = strSignature[2].Substring(0, strSignature[2].Length - 3);
                                    }
                                }
                                else if (arrRespMsgFields[intField].StartsWith("900900408" + GS + "933"))
                                {
                                    strSignature[3] = arrRespMsgFields[intField].Substring(13).Trim();
                                    if (strSignature[3].EndsWith("000"))
                                    {
                                        strSignature[3] = strSignature[3].Substring(0, strSignature[3].Length - 3);
                                    }
                                }
                                else if (arrRespMsgFields[intField].StartsWith("900900508" + GS + "933"))
                                {
                                    strSignature[4] = arrRespMsgFields[intField].Substring(13).Trim();
                                    if (strSignature[4].EndsWith("000"))
                                    {
                                        strSignature[4] = strSignature[4].Substring(0, strSignature[4].Length - 3);
                                    }
                                }
                                else if (arrRespMsgFields[intField].StartsWith("900900608" + GS + "933"))
                                {
                                    strSignature[5] = arrRespMsgFields[intField].Substring(13).Trim();
                                    if (strSignature[5].EndsWith("000"))
                                    {
                                        strSignature[5] = strSignature[5].Substring(0, strSignature[5].Length - 3);
                                    }
                                }
                                else if (arrRespMsgFields[intField].StartsWith("900900708" + GS + "933"))
                                {
                                    strSignature[6] = arrRespMsgFields[intField].Substring(13).Trim();
                                    if (strSignature[6].EndsWith("000"))
                                    {
                                        strSignature[6] = strSignature[6].Substring(0, strSignature[6].Length - 3);
                                    }
                                }
                                else if (arrRespMsgFields[intField].StartsWith("900900808" + GS + "933"))
                                {
                                    strSignature[7] = arrRespMsgFields[intField].Substring(13).Trim();
                                    if (strSignature[7].EndsWith("000"))
                                    {
                                        strSignature[7] = strSignature[7].Substring(0, strSignature[7].Length - 3);
                                    }
                                }
                                else if (arrRespMsgFields[intField].StartsWith("900220123" + GS + "932"))
                                {
                                    // Tag 900 with the "932" marker only sets the MIME type, and
                                    // only when the field mentions "bmp" in any letter case.
                                    if (arrRespMsgFields[intField].ToLower().Contains("bmp")) { m_strctResp.MimeType = "image/bmp"; }
                                }
                                break;
                        }
                    }

                    //concat signature sections
                    if (!string.IsNullOrEmpty(strSignature[0]))
                    {
                        // Chunks are joined in slot order, where null slots add nothing, and every
                        // RS character is then removed from the result.
                        m_strctResp.Signature = string.Empty;
                        foreach (string imageData in strSignature)
                        {
                            m_strctResp.Signature = m_strctResp.Signature + imageData;
                        }
                        m_strctResp.Signature = m_strctResp.Signature.Replace(Convert.ToString(MSG_RS), "");
                    }
                    if ((m_strctResp.Header == string.Empty) && (strHeader != string.Empty))
                    {
                        m_strctResp.Header = strHeader;
                    }
                    // The card type is resolved after every frame, not once at the end.
                    m_strctResp.CardType = ParseCardType(strCardType, m_strctResp.CardNumber);

                    // The per-frame status taken from the field prefix drives the same approved,
                    // declined and incomplete mapping used in the current parser.
                    if (TransStatusIsApproved(strMoreFieldMessage))
                    {
                        m_strctResp.ResponseCode = "0";
                    }
                    else if (TransStatusIsDeclined(strMoreFieldMessage))
                    {
                        m_strctResp.ResponseCode = "303";
                        m_strctResp.Verbiage = ParseError(strMoreFieldMessage, strHostRespText);
                    }
                    else if (TransStatusIsNotComplete(strMoreFieldMessage))
                    {
                        m_strctResp.ResponseCode = strMoreFieldMessage;
                        m_strctResp.Verbiage = ParseError(strMoreFieldMessage, strHostRespText);
                    }
                    else if (m_strctResp.TransStatus != "00" && m_strctResp.TransStatus != "01")
                    {
                        m_strctResp.MoveToFailure();
                    }

                }
                #endregion
            }
            catch
            {
                throw;
            }
        }

        #endregion

        #region SubFunction: Parse Card Type

        /// <summary>
        /// Maps the two-digit card-type code to a label. Codes "08" and anything unlisted both give
        /// "UNKNOWN". The card number argument does not affect the result.
        /// </summary>
        private string ParseCardType(string strTransCardType, string strCardNo)
        {
            switch (strTransCardType)
            {
                case "00": return "DEBIT";

                case "01": return "VISA";

                case "02": return "M/C";

                case "03": return "AMEX";

                case "04": return "DINERS";

                case "05": return "DISCOVER";

                case "06": return "JCB";

                case "07": return "UNIONPAY";

                case "08": return "UNKNOWN";

                case "09": return "GIFT";

                case "10": return "CASH";

                case "11": return "EBTFOODSTAMP";

                case "12": return "EBTCASH";

                default: return "UNKNOWN";

            }
        }
        #endregion

        #region SubFunction: Parse Card Type (lang)

        /// <summary>
        /// Language 
        /// </summary>
        /// <param name="strLanguage">Language selection indicator</param>
        private string ParseLanguage(string strLanguage)
        {
            // Only "0" and "1" are recognised here.
            switch (strLanguage)
            {
                case "0": return "ENG";

                case "1": return "FRA";

                default: return "";
            }
        }
        #endregion

        #region SubFunction: Parse Card Entry Mode

        /// <summary>
        /// Entry mode resolution
        /// </summary>
        /// <param name="strMsgData">Entry mode indicator</param>
        private string ResolveCardEntryMode(string strMsgData)
        {
            // Single-digit entry modes "0" to "6" have codes of their own. Every other value,
            // including empty, maps to "O".
            switch (strMsgData)
            {
                case "0": return "S";
                case "1": return "I";
                case "2": return "C";
                case "3": return "M";
                case "4": return "CS";
                case "5": return "CM";
                case "6": return "N";
                default: return "O";
            }
        }
        #endregion

        #region Recovery

        /// <summary>
        /// All in one recovery routine since last transaction state is closed
        /// </summary>
        private void RecoverLastTransaction()
        {
            // Called from ProcessTransaction's finally block when a first attempt failed. It runs
            // a nested ProcessTransaction with the recovering flag set, so a failure during
            // recovery cannot start another recovery.
            PayLLogger.WriteCommMsg("Entering Transaction Recovery Mode");

            // The flags are reset so the nested wait loop does not exit at once on the old
            // completion or failure state. The response dictionaries are not cleared, so the
            // recovered message adds to or overwrites fields received earlier.
            _transactionState_ResponseComplete = false;
            _transactionState_ReceivingResponse = false;
            _transactionState_ReceiveFailedBeginRecovery = false;
            _transactionState_RecoveringTransaction = true;
            // Recovery gets its own short abort deadline of eight seconds from now. The expiration
            // deadline from ProcessMessage still applies, and it bounds the connect retries.
            _transactionAbortTime = DateTime.Now.AddSeconds(8);

            // The old connection is closed and dropped before the new attempt. Any error while
            // closing is ignored.
            try { if (_terminalConnection != null) { if (_terminalConnection.Connected) { _terminalConnection.Close(); Thread.Sleep(250); } _terminalConnection = null; } } catch (Exception) { }

            // "91" is sent as a complete request. ProcessTransactionResponse recognises an echoed
            // "91" and a "91"-prefixed reply only while the recovering flag is set.
            ProcessTransaction("91");
        }
        #endregion

        #region Disposal

        /// <summary>
        /// Clean up process
        /// </summary>
        public void Dispose()
        {
            // The comm object exists only after a ping request. Cancellation is flagged before
            // disposal.
            _microTrace.Clear();

            if (m_objComm != null)
            {
                m_objComm.CancelCommuncation = true;
                m_objComm.Dispose();
            }
        }
        #endregion

        #region Micro Trace

        /// <summary>
        /// Adds a micro trace
        /// </summary>
        /// <param name="msg">Trace message</param>
        private void AddMicroTrace(string msg)
        {
            // Each entry records the calling method's name (stack frame 1) and the managed thread
            // id. This shows whether a step ran on the request thread or on a receive callback.
            _microTrace.Add(new KeyValuePair<DateTime, string>(
                DateTime.Now,
                $"{(new StackTrace()).GetFrame(1).GetMethod().Name}() / {Thread.CurrentThread.ManagedThreadId} => {msg}"));
        }

        /// <summary>
        /// Dumps the trace
        /// </summary>
        private void DumpMicroTrace(bool clear = false)
        {
            lock (_microTrace)
            {
                // The whole trace is written as a single log message, one tab-indented line per
                // entry, with times in HH:mm:ss:ffff.
                PayLLogger.WriteCommMsg($"TetraV1 MicroTrace:\r\n{string.Join("\r\n", _microTrace.Select(kv => $"\t\t\t{kv.Key.ToString("HH:mm:ss:ffff")}\t{kv.Value}"))}");

                if (clear)
                {
                    _microTrace.Clear();
                }
            }
        }
        #endregion

        #region Core Processing

        /// <summary>
        /// Processes a transaction
        /// </summary>
        /// <param name="transaction">Request message</param>
        private void ProcessTransaction(string transaction)
        {
            // Every request opens a new connection, sends the message, and blocks on flags that
            // the async callbacks set. The loop repeats only through the continue used for
            // recovery connect retries. All other paths break out.
            PayLLogger.WriteCommMsg("Beginning transaction processing");
            AddMicroTrace("Starting request processing");

            bool triggerRecover = false;


            while (true)
            {

                try
                {
                    AddMicroTrace("Connecting to Terminal");

                    // REQID tags the connect and disconnect log lines so that lines from the same
                    // instance can be matched up.
                    PayLLogger.WriteCommMsg($"Connecting to Payment Terminal {m_strctReq.CompType} (REQID {REQID})");
                    _terminalConnection = new TcpClient();
                    // The connect is given one second. If the connect task faults within that
                    // second, Wait throws an AggregateException, which the general catch below
                    // handles. Only a connect still pending after one second reaches the
                    // not-connected branch.
                    _terminalConnection.ConnectAsync(m_strctReq.CompType, int.Parse(m_strctReq.SerialPort)).Wait(1000);

                    //without blocking check connectivity
                    if (_terminalConnection.Connected)
                    {
                        AddMicroTrace("Connected to terminal");
                        AddMicroTrace($"Sending request to terminal => {transaction}");

                        PayLLogger.WriteCommMsg($"Sending: {transaction}");
                        // The message goes out as plain ASCII bytes, with no STX, ETX or length
                        // framing added here.
                        _terminalConnection.Client.Send(Encoding.ASCII.GetBytes(transaction));

                        AddMicroTrace("Request sent");

                        _receiving = true;

                        //begin initial async
                        var state = new ReceiveState();

                        AddMicroTrace("Beginning async receive");

                        // The first receive uses a fresh state. The callback chain then continues
                        // on its own, starting new receives until a message is complete or a read
                        // fails.
                        _terminalConnection.Client.BeginReceive(state.Buffer, 0, state.Buffer.Length, SocketFlags.None, new AsyncCallback(ReceiveResponse), state);

                        AddMicroTrace("Request thread beginning wait loop");

                        // Polls every 10 ms until the response completes, a receive error asks for
                        // recovery, or the abort deadline passes.
                        while (!_transactionState_ResponseComplete && !_transactionState_ReceiveFailedBeginRecovery && DateTime.Now < _transactionAbortTime)
                        {
                            Thread.Sleep(10);
                        }

                        
                        AddMicroTrace("Request thread exiting wait loop: "
                            + $"ResponseComplete => {_transactionState_ResponseComplete}, "
                            + $"ReceiveFailedBeginRecovery => {_transactionState_ReceiveFailedBeginRecovery}, "
                            + $"ReceivingResponse => {_transactionState_ReceivingResponse}, "
                            + $"ReceivingResponse => {_transactionState_ReceivingResponse}");

                        // This case covers data that is still arriving: not complete, no failure,
                        // and data seen within the last second. The thread then keeps waiting past
                        // the abort deadline, up to expiration.
                        if (!_transactionState_ResponseComplete
                            && !_transactionState_ReceiveFailedBeginRecovery
                            && _transactionState_ReceivingResponse
                            && DateTime.Now.Subtract(_transactionState_LastResponseTime).TotalMilliseconds <= 1000)
                        {
                            AddMicroTrace("Attempting to wait for response to complete");

                            // The extended wait ends on completion, on expiration, or after one
                            // second without new data. Heartbeats do not update the last-data
                            // time.
                            while (!_transactionState_ResponseComplete
                                    && DateTime.Now < _transactionExpirationTime
                                    && DateTime.Now.Subtract(_transactionState_LastResponseTime).TotalMilliseconds <= 1000)
                            {
                                Thread.Sleep(10);
                            }

                            // The wait ended in silence rather than completion, so the partial
                            // response is dropped in favour of recovery.
                            if (!_transactionState_ResponseComplete
                                && DateTime.Now.Subtract(_transactionState_LastResponseTime).TotalMilliseconds > 1000)
                            {
                                AddMicroTrace("Attempting to wait for response failed, triggering recovery");

                                triggerRecover = true;
                            }
                        }
                        else if (!_transactionState_ReceivingResponse
                            || _transactionState_ReceiveFailedBeginRecovery)
                        {
                            AddMicroTrace("Have not started receiving response or receive response failed, triggering recovery");

                            // This happens when no callback has run yet, or when a callback set
                            // the failure flag. Recovery starts from the finally block below.
                            triggerRecover = true;

                            DumpMicroTrace(false);
                        }
                        else
                        {
                            AddMicroTrace("Parsing terminal response");

                            // This is also reached when receiving started but no data came in the
                            // last second before the abort deadline. In that case whatever was
                            // gathered so far is parsed.
                            ParseBankResponse();
                        }
                    }
                    else
                    {
                        AddMicroTrace("Failed to connect to terminal");
                        // During recovery, a pending connect is retried until expiration. Each
                        // retry first runs the finally block, which closes and clears the client.
                        if (_transactionState_RecoveringTransaction && DateTime.Now < _transactionExpirationTime)
                        {
                            PayLLogger.WriteCommMsg("RECOVERY MODE => Cannot connect to terminal, retrying");
                            continue;
                        }
                        // Outside recovery, a connect still pending after one second is reported
                        // as the terminal not responding, and no recovery is attempted.
                        m_strctResp.ResponseCode = BeldeTra.ResponseCodeUtils.GetValue(BeldeTra.ResponseCodes.PaymentTerminalNotResponding);
                        m_strctResp.Verbiage = "The payment terminal is not responding";
                    }
                    break;

                }
                catch (SocketException ex)
                {
                    // Socket errors on the request thread, including those from Send or
                    // BeginReceive, are reported as a communication error. Recovery is requested
                    // unless this already is the recovery attempt.
                    AddMicroTrace($"SocketException during processing thread => {ex.ToString()}");
                    m_strctResp.ResponseCode = BeldeTra.ResponseCodeUtils.GetValue(BeldeTra.ResponseCodes.CommunicationError);
                    m_strctResp.Verbiage = "An error occured processing transaction";

                    
                    if(!_transactionState_RecoveringTransaction)
                        triggerRecover = true;

                    DumpMicroTrace(false);

                    break;
                }
                catch (IOException ex)
                {
                    AddMicroTrace($"IOException during processing thread => {ex.ToString()}");
                    m_strctResp.ResponseCode = BeldeTra.ResponseCodeUtils.GetValue(BeldeTra.ResponseCodes.CommunicationError);
                    m_strctResp.Verbiage = "An error occured processing transaction";

                    if (!_transactionState_RecoveringTransaction)
                        triggerRecover = true;

                    DumpMicroTrace(false);

                    break;
                }
                catch (Exception ex)
                {
                    // Any other exception, including a faulted connect or an exception from
                    // ParseBankResponse, takes the same communication-error and recovery path.
                    AddMicroTrace($"IOException during processing thread => {ex.ToString()}");
                    m_strctResp.ResponseCode = BeldeTra.ResponseCodeUtils.GetValue(BeldeTra.ResponseCodes.CommunicationError);
                    m_strctResp.Verbiage = "An error occured processing transaction";

                    if (!_transactionState_RecoveringTransaction)
                        triggerRecover = true;

                    DumpMicroTrace(false);

                    break;
                }
                finally
                {
                    // The connection is shut down here on every exit. ProcessTransactionResponse
                    // may already have closed it and set it to null from the callback thread when
                    // the response completed.
                    if (_terminalConnection != null && _terminalConnection.Client != null)
                    {
                        if (_terminalConnection.Client.Connected)
                        {
                            PayLLogger.WriteCommMsg($"Disconnecting from Payment Terminal {m_strctReq.CompType} (REQID {REQID})");

                            try
                            {
                                AddMicroTrace("Terminal still connected, disconnecting");

                                _terminalConnection.Client.Shutdown(SocketShutdown.Both);
                                _terminalConnection.Client.Close();
                                _terminalConnection.Close();
                            }
                            catch (Exception ex)
                            {
                                AddMicroTrace($"Exception while closing connection to terminal => {ex.ToString()}");

                                DumpMicroTrace(false);
                            }
                        }
                        _terminalConnection = null;
                    }
                    else
                    {
                        PayLLogger.WriteCommMsg($"Disconnecting, already disconnected from Payment Terminal {m_strctReq.CompType} (REQID {REQID})");
                    }
                    // Recovery runs inside this finally block, after the first connection is
                    // closed. The nested call overwrites the response fields that the failed
                    // attempt set.
                    if (!_transactionState_RecoveringTransaction && triggerRecover)
                    {
                        AddMicroTrace("Procesing thread Recover last transaction triggered, starting recovery");

                        RecoverLastTransaction();
                    }
                }
            }
        }
        #endregion

        #region Receive


        /// <summary>
        /// Tracking state during recovery that has be moved to class scope
        /// with > 4 items tracked here
        /// </summary>
        private class ReceiveState
        {
            /// <summary>
            /// Receive buffer
            /// </summary>
            public byte[] Buffer = new byte[1024];

            /// <summary>
            /// Response memory stteam object
            /// </summary>
            public MemoryStream Stream = new MemoryStream();

            /// <summary>
            /// Indicates if the buffer has only H/B
            /// </summary>
            public bool IsHeartbeat => GetIsHeartbeat();

            /// <summary>
            /// Indicates if the buffer has H/B mixed with other data
            /// </summary>
            public bool IsIrregularHeartbeat => GetIsIrregularHeartbeat();

            /// <summary>
            /// Clears the buffer
            /// </summary>
            public void ClearBuffer()
            {
                // Zeroing matters because the heartbeat checks scan the whole 1024-byte buffer.
                // Without it, bytes left over from an earlier read would affect the next check.
                System.Array.Clear(Buffer, 0, Buffer.Length);
            }

            /// <summary>
            /// Commits the buffer to the stream
            /// </summary>
            /// <param name="bytesRead">Number of bytes read</param>
            public void CommitBuffer(int bytesRead)
            {
                // Only the bytes actually read are appended. The stream accumulates the message
                // across reads that share this state.
                Stream.Write(Buffer, 0, bytesRead);

                // After the clear, a following read into the same buffer starts from zeros.
                ClearBuffer();
            }

            /// <summary>
            /// Determines if the heartbeat is proper
            /// </summary>
            public bool GetIsHeartbeat() => Buffer.Where(c => c != 0).All(c => c == 17);

            /// <summary>
            /// Detects if the heartbeat was sent while in the middle of others
            /// </summary>
            public bool GetIsIrregularHeartbeat() => Buffer.Where(c => c == 17).Count() > 1;

            /// <summary>
            /// Returns message and removes H/B
            /// </summary>
            public string GetMessage()
            {
                // The whole stream is decoded as UTF-8 and every byte-17 heartbeat character is
                // removed, including heartbeats mixed into the data.
                return Encoding.UTF8.GetString(Stream.ToArray()).Replace(((char)17).ToString(), string.Empty);
            }
        }

        /// <summary>
        /// Receives response data from the terminal (actually will just pull message as the current parser requires string builder)
        /// </summary>
        /// <param name="result">Async receive result</param>
        private void ReceiveResponse(IAsyncResult result)
        {
            // Runs on a socket callback thread. It either starts the next receive, or hands a full
            // message to ProcessTransactionResponse, or records a failure for the waiting request
            // thread.
            AddMicroTrace("Receiving data from terminal");
            // The flag is set on entry, before EndReceive. Any callback, even one for an empty
            // read or a failed read, counts as having started receiving.
            _transactionState_ReceivingResponse = true;

            try
            {

                AddMicroTrace("Ending async receive");

                //receive buffer size
                int bytesRead = _terminalConnection.Client.EndReceive(result);

                //end of receive data processing: process cleanup below or disconnect
                if (bytesRead > 0)
                { 
                    // The log decodes only the bytes read in this callback, not the whole buffer.
                    AddMicroTrace($"Received {bytesRead} bytes => {Encoding.UTF8.GetString(((ReceiveState)result.AsyncState).Buffer, 0, bytesRead)}");

                    // A chunk made only of byte 17 is logged and dropped without being committed.
                    // Since the last-data time is not updated, a terminal sending only heartbeats
                    // never extends the request thread's wait.
                    if (((ReceiveState)result.AsyncState).IsHeartbeat)
                    {
                        // This is checked only after the heartbeat test passed, so "irregular"
                        // here means two or more heartbeat bytes in one chunk.
                        if (((ReceiveState)result.AsyncState).IsIrregularHeartbeat)
                        {
                            AddMicroTrace($"Received data is IRREGULAR heartbeat");

                            PayLLogger.WriteCommMsg($"Receiving: ({bytesRead} bytes) <HEARTBEAT> (IRREGULAR - {Encoding.UTF8.GetString(((ReceiveState)result.AsyncState).Buffer.Where(c => c != 0).ToArray(), 0, bytesRead)})");
                        }
                        else
                        {
                            AddMicroTrace($"Received data is heartbeat");

                            PayLLogger.WriteCommMsg($"Receiving: ({bytesRead} bytes) <HEARTBEAT>");
                        }

                        AddMicroTrace("Continuing post-heartbeat async receive");

                        //continue receiving data
                        ReceiveState state = new ReceiveState();
                        // A new state is used after a heartbeat, so the stream of a message in
                        // progress is not carried forward here.
                        _terminalConnection.Client.BeginReceive(state.Buffer, 0, state.Buffer.Length, SocketFlags.None, new AsyncCallback(ReceiveResponse), state);

                        return;
                    }
                    else
                    {
                        // This scans the whole buffer for byte 17 and only logs a warning. The
                        // bytes are still committed, and GetMessage strips the heartbeats later.
                        if (Encoding.UTF8.GetString(((ReceiveState)result.AsyncState).Buffer).Contains(((char)17).ToString()))
                        {
                            PayLLogger.WriteCommMsg($"WARNING: Received data contains <HEARTBEAT> with other data elements");

                        }

                        // Only real data refreshes this time. It drives the one-second checks in
                        // ProcessTransaction and the three-second check below.
                        _transactionState_LastResponseTime = DateTime.Now;

                        PayLLogger.WriteCommMsg($"Received: ({bytesRead} bytes) {Encoding.UTF8.GetString(((ReceiveState)result.AsyncState).Buffer, 0, bytesRead)}");
                    }

                }
                else
                {
                    // A zero-byte read, which a socket reports when the peer has closed its side
                    // of the connection, commits nothing.
                    AddMicroTrace("No data was received");

                    if (DateTime.Now < _transactionAbortTime)
                    {
                        // A new receive is started on the same state only before the abort
                        // deadline and within three seconds of the last data. Before any data
                        // arrives, the last-data time is still DateTime.MinValue, so this test
                        // fails.
                        if (DateTime.Now.Subtract(_transactionState_LastResponseTime).TotalSeconds < 3)
                        {
                            AddMicroTrace("Under abort threshold and last response less than 3 seconds, continuing async receive");

                            _terminalConnection.Client.BeginReceive(((ReceiveState)result.AsyncState).Buffer, 0, ((ReceiveState)result.AsyncState).Buffer.Length, SocketFlags.None, new AsyncCallback(ReceiveResponse), result.AsyncState);

                            return;
                        }
                    }

                    if (DateTime.Now < _transactionAbortTime)
                    {
                        AddMicroTrace("Abort threshold exceed");
                    }
                    else if (DateTime.Now.Subtract(_transactionState_LastResponseTime).TotalSeconds > 3)
                    {
                        AddMicroTrace("Last message exceeds 3 seconds");
                    }


                    // No further receive is started. The request thread keeps polling until the
                    // abort deadline, and its checks then decide between recovery and parsing what
                    // was gathered.
                    return;
                }
                //committing data in receive to buffer
                AddMicroTrace("Committing receive buffer");
                ((ReceiveState)result.AsyncState).CommitBuffer(bytesRead);

                //keep receiving until all is in the buffer
                AddMicroTrace($"Post-receive data available => {_terminalConnection.Available}");
                // Data already buffered by the socket means more of the message is waiting, so it
                // is read into the same state. A message split across pauses may still be
                // processed in parts, and ProcessTransactionResponse then asks for the rest.
                if (_terminalConnection.Available > 0)
                {
                    AddMicroTrace($"Continuing async receive of more data");

                    _terminalConnection.Client.BeginReceive(((ReceiveState)result.AsyncState).Buffer, 0, ((ReceiveState)result.AsyncState).Buffer.Length, SocketFlags.None, new AsyncCallback(ReceiveResponse), result.AsyncState);
                }
                else
                {
                    PayLLogger.WriteCommMsg($"Message Received: {((ReceiveState)result.AsyncState).GetMessage()}");
                    AddMicroTrace("No more data to receive, parsing received message");

                    // GetMessage decodes the whole accumulated stream without heartbeats.
                    // Exceptions from processing, such as a field shorter than its tag, land in
                    // the catch blocks below.
                    ProcessTransactionResponse(((ReceiveState)result.AsyncState).GetMessage());
                }

                
            }
            catch (SocketException ex)
            {
                AddMicroTrace($"SocketException receiving data {ex.ToString()}");
                PayLLogger.WriteCommMsg($"Exception communicating: {ex.ToString()}");

                // Outside recovery and before expiration, the callback only raises the flag. The
                // request thread then leaves its wait loop and starts recovery.
                if (!_transactionState_RecoveringTransaction && DateTime.Now < _transactionExpirationTime)
                {
                    AddMicroTrace("Not in transaction recovery and under expiration threshold, triggering recovery");

                    _transactionState_ReceiveFailedBeginRecovery = true;

                }
                else
                {
                    if (_transactionState_RecoveringTransaction)
                    {
                        AddMicroTrace("Exception during recovery, fatal, returning comm error");
                    }
                    else
                    {
                        AddMicroTrace("Expiration time exceeded, fatal, returning comm error");
                    }

                    // During recovery, or after expiration, no flag is raised. The request thread
                    // keeps waiting until its abort deadline, then finds this code already set.
                    m_strctResp.ResponseCode = BeldeTra.ResponseCodeUtils.GetValue(BeldeTra.ResponseCodes.CommunicationError);
                    m_strctResp.Verbiage = "An error occured processing transaction";
                    
                    DumpMicroTrace(false);
                }

            }
            catch (IOException ex)
            {
                AddMicroTrace($"IOException receiving data {ex.ToString()}");
                PayLLogger.WriteCommMsg($"Exception communicating: {ex.ToString()}");

                if (!_transactionState_RecoveringTransaction && DateTime.Now < _transactionExpirationTime)
                {
                    AddMicroTrace("Not in transaction recovery and under expiration threshold, triggering recovery");

                    _transactionState_ReceiveFailedBeginRecovery = true;

                }
                else
                {
                    if (_transactionState_RecoveringTransaction)
                    {
                        AddMicroTrace("Exception during recovery, fatal, returning comm error");
                    }
                    else
                    {
                        AddMicroTrace("Expiration time exceeded, fatal, returning comm error");
                    }

                    m_strctResp.ResponseCode = BeldeTra.ResponseCodeUtils.GetValue(BeldeTra.ResponseCodes.CommunicationError);
                    m_strctResp.Verbiage = "An error occured processing transaction";

                    DumpMicroTrace(false);
                }
            
            }
            catch (Exception ex)
            {
                AddMicroTrace($"Exception receiving data {ex.ToString()}");
                PayLLogger.WriteCommMsg($"Exception communicating: {ex.ToString()}");

                // Every other exception is handled like the socket and IO cases: a recovery
                // request while time remains, otherwise a final communication error.
                if (!_transactionState_RecoveringTransaction && DateTime.Now < _transactionExpirationTime)
                {
                    AddMicroTrace("Not in transaction recovery and under expiration threshold, triggering recovery");

                    _transactionState_ReceiveFailedBeginRecovery = true;

                }
                else
                {
                    if (_transactionState_RecoveringTransaction)
                    {
                        AddMicroTrace("Exception during recovery, fatal, returning comm error");
                    }
                    else
                    {
                        AddMicroTrace("Expiration time exceeded, fatal, returning comm error");
                    }

                    m_strctResp.ResponseCode = BeldeTra.ResponseCodeUtils.GetValue(BeldeTra.ResponseCodes.CommunicationError);
                    m_strctResp.Verbiage = "An error occured processing transaction";

                    DumpMicroTrace(false);
                }
            }


        }
        #endregion

        #region Process Transaction Response

        /// <summary>
        /// Processes a transaction response
        /// </summary>
        /// <param name="incomingMessage">Message received from the terminal</param>
        private void ProcessTransactionResponse(string incomingMessage)
        {
            // Runs on the callback thread for each gathered message. It sets _transactionStatus
            // and the completion flag, fills the response dictionaries, and either ACKs and keeps
            // listening or closes the connection.
            AddMicroTrace("Starting processing transaction response");

            //no actual response, reject in transaction processing section and send ACK
            if (_transactionState_RecoveringTransaction && incomingMessage.StartsWith("91"))
            {
                if (incomingMessage.Equals("91"))
                {
                    AddMicroTrace("Recovery failed, terminal echoed request 91, nothing to recover");

                    PayLLogger.WriteCommMsg($"TetraV1: Recovery request did not return a valid transaction");

                    m_strctResp.ResponseCode = "304";
                    m_strctResp.Verbiage = "Communication Error - Check if transaction completed on Payment Terminal";

                    // Marks the response complete so the waiting request thread exits.
                    // ParseBankResponse is still reached; with no status it keeps the 304 code.
                    _transactionState_ResponseComplete = true;

                    return;
                }
                else
                {
                    AddMicroTrace("Recovery beginning");
                    // During recovery, a reply that starts with "91" and says more than "91" has
                    // its first three characters removed, and the rest is parsed like a normal
                    // response.
                    incomingMessage = incomingMessage.Substring(3);
                }
            }


            //readonly types --> 17|0 sent upon key press 96:78 upon user cancellation
            if (incomingMessage.Length == 3)
            {
                AddMicroTrace($"Response is error or status ({incomingMessage})");

                // A three-character message carries only a status. For "120" the status is "12",
                // which ParseBankResponse maps to response code "12" with "Cancelled by User".
                _transactionStatus = incomingMessage.Substring(0, 2);
                _transactionState_ResponseComplete = true;
                return;
            }

            #region sort-of standardized response parsing, process an ACK

            var doAcknowledgmentPoll = false;

            // The message is split on RS. The values parsed for each field, however, come from the
            // whole message after its first four characters.
            var incomingFields = incomingMessage.Split(RS).ToList();
 
            foreach (var incomingField in incomingFields)
            {
                // The first three characters identify the result. The third of them is used as the
                // result number, and only result number "0" can complete the response.
                var possibleTxnId = incomingField.Substring(0, 3);
                var possibleRswId = incomingField.Substring(2, 1);
                
                // For "000" FS "10100" FS "1091250", dropping four characters leaves "10100" FS
                // "1091250", which splits into tag 101 with "00" and tag 109 with "1250".
                var possibleValues = incomingMessage.Substring(4).Split(FIELD_SEPARATOR);

                int intTransType = 0;
                // When TryParse fails, the value is 0, so a non-numeric prefix still falls inside
                // the 0 to 17 range below.
                int.TryParse(possibleTxnId.Substring(0, 2), out intTransType);

                if (new List<string>() { "51", "58" }.Contains(m_strctReq.Action))
                {
                    // For batch close actions "51" and "58", any type from 0 to 17 qualifies for
                    // the ACK check. Other actions also require that the field contain no GS.
                    doAcknowledgmentPoll = intTransType >= 0 && intTransType <= 17;
                }
                else
                {
                    //only applicable for TXN 0-17 except not TXN 1X03 (common to the iov65s / vx 680)
                    doAcknowledgmentPoll = intTransType >= 0 && intTransType <= 17 && !incomingField.Contains(GS);
                }

                //confirm transaction type and result # + # of results
                if (doAcknowledgmentPoll)
                {                    
                    PayLLogger.WriteCommMsg($"TetraV1: Processing tranaction result # {possibleRswId}");
                    
                    // A result number other than "0" is only logged. The status is not taken from
                    // it, and the response cannot be completed by it.
                    if (!possibleRswId.Equals("0"))
                    {
                        PayLLogger.WriteCommMsg($"TetraV1: Response appears to be MULTI-TRANS, this is NOT supported by Renvolia");
                    }
                    else
                    {
                        _transactionStatus = possibleTxnId.Substring(0, 2);
                    }
                }                

                //check all possible values
                foreach (var possibleValue in possibleValues)
                {
                    // Values starting with "90" go through the GS block below. Every other value
                    // is stored under its first three characters, replacing any earlier value with
                    // the same tag. Each stored value also sets the completion flag again, so the
                    // last one stored decides it.
                    var responseDataName = string.Empty;
                    var responseDataTag = string.Empty;

                    if (possibleValue.StartsWith("90"))  //value is 90
                    {
                        responseDataName = possibleValue.Substring(0, 2);
                        responseDataTag = possibleValue.Substring(2, 1);
                    }
                    else
                    {
                        responseDataName = possibleValue.Substring(0, 3);
                    }

                    //tms information request and result
                    if (responseDataName.Equals("90") || responseDataName.Equals("00") && possibleValue.Contains(GS))
                    {   
                        var transactionInformationType = possibleValue.Substring(3, 2);
                        var transactionInformationLength = possibleValue.Substring(5, 2);
                        var transactionInformationFormat = possibleValue.Substring(7, 2);

                        //list parameter data and handle additional tags that are signature specific                        
                        foreach (string param in possibleValue.Split(GS).Skip(1))
                        {
                            if (param.StartsWith("930") || param.StartsWith("932"))
                            {
                                // The current key is kept in a field, so a 931 or 933 part in a
                                // later message still writes to the last key named by 930 or 932.
                                _currentFieldKey = param.Substring(3);

                                // Tag 930 names an EMV element and 932 names a report element.
                                // Each key is created empty the first time it is seen.
                                if (param.StartsWith("930") && !_responseDataEMVElements.ContainsKey(_currentFieldKey))
                                {
                                    _responseDataEMVElements.Add(_currentFieldKey, string.Empty);
                                }
                                else if (param.StartsWith("932") && !_responseDataReportElements.ContainsKey(_currentFieldKey))
                                {
                                    _responseDataReportElements.Add(_currentFieldKey, string.Empty);
                                }
                            }
                            else
                            {
                                string fieldData = param.Substring(3);
                                if (param.StartsWith("931"))
                                {
                                    // A 931 part replaces the value of the current EMV key.
                                    _responseDataEMVElements[_currentFieldKey] = fieldData;
                                }
                                else if (param.StartsWith("933"))
                                {
                                    if (_currentFieldKey.StartsWith("SignatureData"))
                                    {
                                        // Signature keys gather their chunks by appending across
                                        // parts and messages. Every other report key keeps only
                                        // its latest 933 value.
                                        _responseDataReportElements[_currentFieldKey] += fieldData;
                                    }
                                    else
                                    {
                                        _responseDataReportElements[_currentFieldKey] = fieldData;
                                    }
                                }
                            }
                        }
                    }
                    else
                    {

                        //add or update key
                        if (!_responseData.ContainsKey(responseDataName))
                            _responseData.Add(possibleValue.Substring(0, 3), possibleValue.Substring(3));
                        else
                            _responseData[possibleValue.Substring(0, 3)] = possibleValue.Substring(3);

                        //updated in v5.240 to support multi-trans txn types
                        _transactionState_ResponseComplete = doAcknowledgmentPoll && possibleRswId.Equals("0");
                    }
                }
            }
            #endregion

            //start listening again
            if (!_transactionState_ResponseComplete)
            {
                // An incomplete response is acknowledged so the terminal sends more. The next
                // receive is posted before the ACK goes out, so a callback is already pending when
                // the terminal replies.
                AddMicroTrace("Response is not complete, continuing async receive prior to ACK");

                //continue receiving data with pending response data from terminal
                ReceiveState state = new ReceiveState();
                _terminalConnection.Client.BeginReceive(state.Buffer, 0, state.Buffer.Length, SocketFlags.None, new AsyncCallback(ReceiveResponse), state);

                
                AddMicroTrace($"Sending ECR ack to terminal => {990}");

                PayLLogger.WriteCommMsg($"Sending: {990}");
                // The ACK is the literal text "990", sent without framing.
                _terminalConnection.Client.Send(Encoding.UTF8.GetBytes("990"));

                AddMicroTrace("ACK sent");
            }
            else if (_terminalConnection != null && _terminalConnection.Client != null)
            {
                // On completion, the callback thread closes and clears the connection itself. The
                // request thread's finally block then finds it already gone.
                PayLLogger.WriteCommMsg($"Disconnecting from Payment Terminal {m_strctReq.CompType} (REQID {REQID})");

                try
                {
                    AddMicroTrace("Terminal still connected, disconnecting");

                    _terminalConnection.Client.Shutdown(SocketShutdown.Both);
                    _terminalConnection.Client.Close();
                    _terminalConnection.Close();
                    _terminalConnection = null;
                }
                catch (Exception ex)
                {
                    AddMicroTrace($"Exception while closing connection to terminal => {ex.ToString()}");

                    DumpMicroTrace(false);
                }
            }
            else
            {
                // Reached when the response is complete but the client or its socket is already
                // null.
                PayLLogger.WriteCommMsg($"Disconnecting, already disconnected from Payment Terminal {m_strctReq.CompType} (REQID {REQID})");
            }
        }
        #endregion


    }
}
