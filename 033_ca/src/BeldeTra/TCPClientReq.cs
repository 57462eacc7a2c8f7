/*
 * Serves one TCP connection of a payment service and runs the requests that arrive on it. Bytes
 * are read asynchronously into a text buffer. A complete message is one framed by TRANS markers,
 * or a buffer that is a whole XML element or JSON object. A TRANS message goes through
 * ProcessMessage. That method seeds a one-row request/response pair (InitDBLog), parses the XML
 * into the request row, validates it, checks for duplicates and unacknowledged earlier
 * transactions, and routes by request_type to a processor handler. It then stores the request, the
 * response, a fail placeholder and the receipt rows, and sends the serialized response back
 * through SendData. Other whole documents go to dedicated handlers: table-pay, UNIO, runtime and
 * configuration updates, terminal and transaction utilities, and taxi requests. Several paths
 * build a second instance with no socket, run an internal TRANS message on it, and read its
 * m_Response.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Net.Sockets;
using System.Data;
using System.Data.SqlTypes;
using ZenbeVia;
using ca.renvolia.SynoRex;
using ca.renvolia.TaxiPayCore.Messaging;
using ca.renvolia.taxipay;
using System.IO;
using System.Xml;
using System.Net;
using System.Configuration;
using System.Threading;
using System.Globalization;
using PayLTool;
using System.Data.SqlClient;
using ca.renvolia.TablePay;
using System.Text.RegularExpressions;
using ca.renvolia.TaxiPayCore;
using ca.renvolia.omnitrans.core.RequestsResponses;
using Newtonsoft.Json;
using System.Net.Http;
using ca.renvolia.SynoRex.Global;
using ca.renvolia.UNIO;

namespace BeldeTra
{
    /// <summary>
    /// Each instance holds the state of one message at a time: m_Request and m_Response are
    /// replaced on every ProcessMessage call. ReceiveData uses m_boolProcessing to refuse a second
    /// request while one is running. Instances made with the parameterless constructor have no
    /// socket, so their SendData only logs.
    /// </summary>
    internal class TCPClientReq
    {
        /// <summary>
        /// Header value sent with every attempt of the background posting thread in
        /// PostTransactionToDalnetoTrans, together with the client ID header.
        /// </summary>
        internal const string RENVOLIA_API_KEY = "<API_KEY>";
        /// <summary>
        /// Header value sent with the gift-card-provider lookup that the track-parsing branch
        /// (98/85) of ProcessMessage performs before it picks a track parser.
        /// </summary>
        internal const string SERVICES_RENVOLIA_API_KEY = "<SERVICES_API_KEY>";

        /// <summary>
        /// Callback that InformServerCnnReset calls with the remote client address when the peer
        /// closes, the buffer overflows or a socket error occurs. It is null on internal instances,
        /// and the notification is then skipped.
        /// </summary>
        private TCPConnectionReset ConnectionReset;

        /// <summary>
        /// ReceiveData looks for this pair in an upper-cased copy of the buffer to cut out a
        /// complete transaction, and SendData wraps every outgoing response in the same pair.
        /// </summary>
        internal const string MSG_START_INDICATOR = "<TRANS>";
        internal const string MSG_END_INDICATOR = "</TRANS>";
        /// <summary>
        /// A buffer holding both PTT markers is left untouched by ReceiveData. ProcessMessage
        /// echoes a PTT-framed message back unchanged when it fails to parse as a transaction.
        /// </summary>
        internal const string MSG_PTTREQ_START_INDICATOR = "<PTTRequest>";
        internal const string MSG_PTTREQ_END_INDICATOR = "</PTTRequest>";
        /// <summary>
        /// Size of the receive buffer and of each BeginReceive. It is also the limit on buffered
        /// text: once the buffer holds more than this many characters while idle, ReceiveData sends
        /// an error and drops the connection.
        /// </summary>
        private const int READ_SIZE = 65536;

        /// <summary>
        /// While a subsystem has signalled that it owns the connection
        /// (m_boolProcessingBySubSystem), ReceiveData hands each unpacked chunk to this delegate
        /// instead of buffering it, and then re-arms the receive.
        /// </summary>
        public MsgProcessHandler SubSystemHandling;

        /// <summary>
        /// Processed amount of the first response row as an integer. It is 0 when no response table
        /// exists yet or the table is empty.
        /// </summary>
        internal int AmountPaid
        {
            get
            {
                return (m_Response != null && m_Response.Count > 0) ? Convert.ToInt32(m_Response[0].processed_amt) : 0;
            }
        }

        /// <summary>
        /// True only when exactly one response row exists and its resp_code is the NORMAL enum
        /// value in text form. The void-last-terminal-transaction branch of ProcessAddInRequest
        /// replies with this value.
        /// </summary>
        internal bool Success
        {
            get
            {
                return m_Response != null && m_Response.Count == 1 && m_Response[0].resp_code == ((int)RESP_CODE.NORMAL).ToString();
            }
        }

        /// <summary>
        /// Tip amount of the first response row as an integer, with the same empty-table fallback
        /// of 0 as AmountPaid.
        /// </summary>
        internal int TipPaid
        {
            get
            {
                return (m_Response != null && m_Response.Count > 0) ? Convert.ToInt32(m_Response[0].tip_amt) : 0;
            }
        }

        /// <summary>
        /// Rebuilt from the handler's processor response after credit/debit and legacy table-pay
        /// processing. ProcessMessage appends its CardTypePT to the serialized response when that
        /// value is not blank.
        /// </summary>
        internal ProcessorResponseParam ProcessorResponse { get; set; }

        /// <summary>
        /// Assigning a client closes any previous connection and records the remote address. It
        /// then starts the first asynchronous read, so the setter itself starts the read loop.
        /// ReceiveData re-arms the read after each chunk it accepts.
        /// </summary>
        public TcpClient TPCClient
        {
            get { return m_objClient; }
            set
            {
                CancelConnection();

                m_objClient = value;

                // The address must be stored before IsLocalPAYLinq runs, because that method reads
                // m_strRemoteClientIP rather than the endpoint.
                m_strRemoteClientIP = ((IPEndPoint)value.Client.RemoteEndPoint).Address.ToString();
                // A connection from this host, whether by loopback or by one of its own IPv4
                // addresses, is recorded as 127.0.0.1. That string is what InformServerCnnReset
                // later reports.
                if (IsLocalPAYLinq())
                {
                    m_strRemoteClientIP = "127.0.0.1";
                }

                // The client itself is passed as async state; ReceiveData reads it back from
                // ar.AsyncState and skips the callback when the state is null.
                m_objClient.Client.BeginReceive(m_bytRecData, 0, READ_SIZE, SocketFlags.None, new AsyncCallback(ReceiveData), m_objClient);
            }
        }

        /// <summary>
        /// Passed to the default credit/debit handler and to the legacy table-pay handler.
        /// SplitNumber goes only to the credit/debit handler.
        /// </summary>
        public bool AllowSplit = true;
        public int SplitNumber = 0;

        internal bool Config_IsOnline = true;
        internal bool Config_UseManualEntry = false;

        /// <summary>
        /// Replaced in ReceiveData from the async state. The table-pay path may also replace it
        /// with a new outbound connection to the terminal when the original socket is gone.
        /// </summary>
        TcpClient m_objClient = null;
        string m_strRemoteClientIP = null;

        /// <summary>
        /// Raw read buffer. It is reused for every BeginReceive and cleared after its text is
        /// appended to m_sbData.
        /// </summary>
        byte[] m_bytRecData = new byte[READ_SIZE];
        /// <summary>
        /// Accumulates unpacked text across chunks until a complete message is present. It is
        /// emptied after each processed message and when the overflow guard fires.
        /// </summary>
        StringBuilder m_sbData = new StringBuilder();

        /// <summary>
        /// Single-row request and response tables created per message by InitDBLog. Most methods
        /// index row 0 directly and rely on that seeded row being there; nested instances read each
        /// other's m_Response after ProcessMessage.
        /// </summary>
        internal dtsRequestRespone.tblRequestDataTable m_Request = null;
        internal dtsRequestRespone.tblResponseDataTable m_Response = null;

        /// <summary>
        /// Adapters created in InitDBLog with connections from DBServer.DBCnn. ProcessMessage
        /// closes both connections in its finally block.
        /// </summary>
        dtsRequestResponeTableAdapters.tblRequestTableAdapter m_daReq = null;
        dtsRequestResponeTableAdapters.tblResponseTableAdapter m_daResp = null;

        /// <summary>
        /// m_boolProcessing is set while a message runs so that ReceiveData answers a concurrent
        /// request with a busy error. m_boolProcessingBySubSystem is toggled by
        /// SubSystemMsgProcessingEvent and switches ReceiveData into pass-through mode.
        /// </summary>
        bool m_boolProcessing = false;
        bool m_boolProcessingBySubSystem = false;

        /// <summary>
        /// Created on the first processed request and reused afterwards. ProcessMessage resets
        /// CancelProcComm to false before reuse and sets it to true in its finally block.
        /// </summary>
        protected ProcessorComm m_oProcessor = null;

        /// <summary>
        /// Used for internal instances that run a message without a socket. Their responses are
        /// logged by SendData and read back from m_Response by the caller.
        /// </summary>
        public TCPClientReq()
        {
            ProcessorResponse = new ProcessorResponseParam();
        }

        /// <summary>
        /// Assigning TPCClient starts the first read at once; the reset callback is stored on the
        /// next line.
        /// </summary>
        public TCPClientReq(TcpClient objClient, TCPConnectionReset SvrNotifiedObj) : this()
        {
            this.TPCClient = objClient;
            ConnectionReset = SvrNotifiedObj;
        }

        /// <summary>
        /// Closes the socket when the object is collected. CancelConnection ignores any exception
        /// from Close.
        /// </summary>
        ~TCPClientReq()
        {
            CancelConnection();
        }

        /// <summary>
        /// Builds a void (request 00, action 30) that references the approved response row's trans
        /// ID, location, register, request trans ID, amount and cashier. It sends the void over a
        /// new loopback connection to this service's own listening port, so the void is handled by
        /// another connection's ReceiveData/ProcessMessage. The method returns true once the
        /// exchange ends without an exception and false on any exception, such as a refused
        /// connection or a timeout.
        /// </summary>
        internal bool AutoVoidPartialApproval()
        {
            // Saves the approved response before the void is sent. ProcessMessage then changes
            // resp_code to 114, adds the funds message, and saves the row again.
            m_daResp.Update(m_Response); //save old response
            string strTransMsg = string.Format("<TRANS><REQUEST_TYPE>{0}</REQUEST_TYPE><ACTION_TYPE>{1}</ACTION_TYPE><TRANS_ID_TO_VOID>{2}</TRANS_ID_TO_VOID><LOCATION>{3}</LOCATION><REGISTER>{4}</REGISTER><REQ_TRANS_ID>{5}</REQ_TRANS_ID><AMOUNT>{6}</AMOUNT><CASHIER>{7}</CASHIER></TRANS>", "00", "30", m_Response[0].payl_trans_id, m_Response[0].location, m_Response[0].register, m_Response[0].req_trans_id, m_Response[0].processed_amt, m_Response[0].cashier);
            try
            {
                using (TcpClient Client = new TcpClient("127.0.0.1", GlobalParams.PAYLSetup.PortID))
                {
                    // Both timeouts are CrDbTransTimeOut milliseconds, so a processor that never
                    // answers makes Receive throw, and the method returns false.
                    Client.SendTimeout = GlobalParams.PAYLSetup.CrDbTransTimeOut;
                    Client.ReceiveTimeout = GlobalParams.PAYLSetup.CrDbTransTimeOut;

                    Client.Client.Send(Encoding.ASCII.GetBytes(strTransMsg));

                    MemoryStream Repsonse = new MemoryStream();
                    int bytes = 0;
                    // At least one read is made. The loop continues only while more bytes are
                    // already queued and the last read returned data; a read of 0 means the peer
                    // closed the connection.
                    do
                    {
                        byte[] bytRecData = new byte[32767];
                        bytes = Client.Client.Receive(bytRecData);
                        Repsonse.Write(bytRecData, 0, bytes);
                    }
                    while (Client.Available > 0 && bytes != 0);


                    string strResponse = Encoding.ASCII.GetString(Repsonse.ToArray());

                    Client.Close();

                    return true;
                }
            }
            catch (Exception) { return false; }

        }

        /// <summary>
        /// Builds a standalone one-row response with the same placeholder values as InitDBLog and
        /// the given code and message, then serializes it. ReceiveData uses it to refuse requests
        /// before any parsing, so m_Response is left untouched.
        /// </summary>
        internal string BuildErrorResponse(string ErrorCode, string ErrMsg)
        {
            dtsRequestRespone.tblResponseDataTable tblResp = new dtsRequestRespone.tblResponseDataTable();
            dtsRequestRespone.tblResponseRow drNewResp = tblResp.NewtblResponseRow();
            drNewResp.payl_trans_id = "1"; //somehow a 1 is required. don't know why
            drNewResp.location = "BLANK";
            drNewResp.register = "BLANK";
            drNewResp.trans_no = 0;
            drNewResp.request_type = "-1";
            drNewResp.payl_trn_time = DateTime.Now;
            drNewResp.action_type = "NA";
            drNewResp.resp_code = ErrorCode;
            drNewResp.resp_msg = ErrMsg;
            drNewResp.card_entry_mode = "U";
            drNewResp.acked = 0;
            drNewResp.card_code = string.Empty;
            drNewResp.provider = "NA";
            drNewResp.isPartialApproval = false;
            drNewResp.Demo = false;
            drNewResp.status_dt = DateTime.Now;
            drNewResp.cashBack = string.Empty;
            drNewResp.postedToPos = false;
            drNewResp.tid = string.Empty;
            drNewResp.cvd_response = string.Empty;
            tblResp.AddtblResponseRow(drNewResp);

            return Messaging.SerializeResponseMsg(tblResp);
        }

        /// <summary>
        /// Closes the socket and swallows any exception, including one from an already disposed
        /// client. It then clears m_boolProcessing in every case. The field still references the
        /// closed client afterwards.
        /// </summary>
        public void CancelConnection()
        {
            if (m_objClient != null)
            {
                try
                {
                    m_objClient.Close();
                }
                catch (ObjectDisposedException)
                {
                }
                catch { }
            }
            m_boolProcessing = false;
        }

        /// <summary>
        /// Returns false when the database reports an unacknowledged earlier transaction for the
        /// same location, register and trans_no; resp_code is then set to PREVTRANS_NOACK. A
        /// database exception also returns false, with resp_code left at whatever it held before
        /// (SYS_ERROR by default). ProcessMessage calls this only when RequireTransNo holds for the
        /// request.
        /// </summary>
        private bool CanProceedToNextTrans()
        {
            dtsRequestResponeTableAdapters.tblResponseTableAdapter da = new dtsRequestResponeTableAdapters.tblResponseTableAdapter();
            dtsRequestRespone.tblResponseDataTable dtPrevUnAcked = null;

            try
            {
                // The using block disposes the connection when the lookup finishes. The finally
                // block then disposes the result table and the adapter.
                using (SqlConnection oCnn = DBServer.DBCnn)
                {
                    oCnn.Open();

                    da.Connection = oCnn;
                    dtPrevUnAcked = da.GetPreviousUnAckTrans(m_Request[0].location, m_Request[0].register, m_Request[0].trans_no);

                    if (dtPrevUnAcked.Count > 0)
                    {
                        m_Response[0].resp_code = ((int)RESP_CODE.PREVTRANS_NOACK).ToString();
                        return false;
                    }
                }

                return true;
            }
            catch (Exception oEx)
            {
                Logger.WriteLog(oEx);
                return false;
            }
            finally
            {
                if (dtPrevUnAcked != null) dtPrevUnAcked.Dispose();
                if (da != null) da.Dispose();
            }
        }

        /// <summary>
        /// Removes the fail placeholder keyed by the current request's payl_trans_id. Errors are
        /// logged and swallowed. It runs after a successful or EMV-error save, for action 98/23,
        /// and inside SaveFailResponseToDB before a final fail row is written.
        /// </summary>
        private void DeleteFailResponse()
        {
            dtsRequestResponeTableAdapters.tblResponseFailTableAdapter da = new dtsRequestResponeTableAdapters.tblResponseFailTableAdapter();

            try
            {
                using (SqlConnection oCnn = DBServer.DBCnn)
                {
                    oCnn.Open();

                    da.Connection = oCnn;
                    da.DeleteFailPlaceholder(m_Request[0].payl_trans_id);

                }
            }
            catch (Exception oEx)
            {
                Logger.WriteLog(oEx);
            }
            finally
            {
                da.Dispose();
            }
        }

        /// <summary>
        /// Outputs the location and register code when exactly one register row matches the IP and
        /// returns true. Zero rows or several rows log a message and return false, with both
        /// outputs set to empty strings. ParseRequestMsg calls it up to three times with different
        /// address forms.
        /// </summary>
        internal bool GetLocRegFromIP(out string strLoc, out string strReg, string ip)
        {
            dtsPAYLinqSettings.tblRegisterDataTable dtReg = new dtsPAYLinqSettings.tblRegisterDataTable();
            dtsPAYLinqSettingsTableAdapters.tblRegisterTableAdapter daReg = new dtsPAYLinqSettingsTableAdapters.tblRegisterTableAdapter();
            daReg.Connection = DBServer.DBCnn;

            daReg.GetLocRegByIP(dtReg, ip);

            strLoc = "";
            strReg = "";

            // Only a single match is accepted, so an IP shared by two registers resolves to
            // nothing instead of picking one.
            if (dtReg.Rows.Count == 1)
            {
                strLoc = dtReg[0].loc_id;
                strReg = dtReg[0].reg_code;
                return true;
            }
            else if (dtReg.Rows.Count > 0)
            {
                PayLTool.PayLLogger.WriteCommMsg("BeldeTra.tcpClientREq.GetLocFromIP: IP Address: " + ip + " Duplicate IP addresses found",
                                                 GlobalParams.PAYLSetup.LogPtree,
                                                 1); //multiple ips
                return false;
            }
            else
            {
                PayLTool.PayLLogger.WriteCommMsg("BeldeTra.tcpClientREq.GetLocFromIP: IP Address: " + ip + " IP address not found",
                                                 GlobalParams.PAYLSetup.LogPtree,
                                                 1); //ip not found
                return false;
            }
        }

        /// <summary>
        /// Any exception yields an empty string; otherwise the result is whatever
        /// DBServer.LookUpValue returns, cast to string. The TaxiPay terminal registration uses it
        /// to validate the activation code.
        /// </summary>
        internal static string GetTerminalIDByActivationCode(string activationCode)
        {
            string retVal = string.Empty;

            try
            {
                // SqlEscape doubles single quotes so that the code stays inside the quoted SQL
                // literal.
                retVal = (string)DBServer.LookUpValue($"SELECT [terminal_id] FROM [tblTerminal] WHERE [taxiPayActivationCode]='{SqlEscape(activationCode)}'");
            }
            catch (Exception) { }

            return retVal;
        }

        /// <summary>
        /// Only active registers count: isActive must be NULL or 1. Exceptions yield an empty
        /// string.
        /// </summary>
        internal static string GetLocationIdByRegisterId(string registerId)
        {
            string retVal = string.Empty;

            try
            {
                retVal = (string)DBServer.LookUpValue(string.Format("select [loc_id] FROM [tblRegister] WHERE [reg_code] = '{0}' AND ([isActive] IS NULL OR [isActive]=1)", SqlEscape(registerId)));
            }
            catch { }

            return retVal;
        }

        /// <summary>
        /// Maps a terminal to its register through tblRegisterTerminal. Any exception yields an
        /// empty string.
        /// </summary>
        internal static string GetRegisterIdByTerminalId(string terminalId)
        {
            string retVal = string.Empty;

            try
            {
                retVal = (string)DBServer.LookUpValue($"SELECT [reg_code] FROM [tblRegisterTerminal] WHERE [terminal_id]='{SqlEscape(terminalId)}'");
            }
            catch { }

            return retVal;
        }

        /// <summary>
        /// Unlike its sibling lookups, this method has no catch, so a database exception reaches
        /// the caller. The caller is ProcessTerminalUtilityRequest (whose catch reports
        /// INTERNALERROR) or ProcessRequest_TablePay.
        /// </summary>
        internal static string GetTerminalIDByIPAddress(string ip)
        {
            dtsPAYLinqSettings.tblTerminalDataTable dt = null;

            dtsPAYLinqSettingsTableAdapters.tblTerminalTableAdapter da = null;

            using (dt = new dtsPAYLinqSettings.tblTerminalDataTable())
            {
                using (da = new dtsPAYLinqSettingsTableAdapters.tblTerminalTableAdapter())
                {
                    da.Connection = DBServer.DBCnn;
                    return (string)new dtsPAYLinqSettingsTableAdapters.tblTerminalTableAdapter { Connection = DBServer.DBCnn }.LookUpIDFromIP(ip);
                }
            }
        }

        /// <summary>
        /// Skips rows whose terminal_id is NULL or blank, and orders matches by createdOn
        /// descending so the most recently created match comes first. Exceptions yield an empty
        /// string.
        /// </summary>
        internal static string GetTerminalIDBySerialNumber(string serialNumber)
        {
            string retVal = string.Empty;

            try
            {
                retVal = (string)DBServer.LookUpValue(string.Format(string.Format("SELECT [terminal_id] FROM [tblTerminal] WHERE [serialNumber] = '{0}' AND terminal_id IS NOT NULL AND LTRIM(RTRIM(terminal_id))<>'' ORDER BY createdOn DESC", SqlEscape(serialNumber))));
            }
            catch { }

            return retVal;
        }

        /// <summary>
        /// Used only when a table-pay request carries a pathway ID under a licence whose table-pay
        /// host locale is NA. An empty result there makes the request fail as not configured.
        /// </summary>
        internal static string GetTerminalIDByPathwayId(string pathwayId)
        {
            string retVal = string.Empty;

            try
            {
                retVal = (string)DBServer.LookUpValue(string.Format(string.Format("SELECT [terminal_id] FROM [tblTerminal] WHERE [pathway_id] = '{0}'", SqlEscape(pathwayId))));
            }
            catch { }

            return retVal;
        }

        /// <summary>
        /// Works in two steps: the terminal ID from the IP, then the terminal row by that ID. It
        /// returns true only with exactly one row that has a non-blank locationId. A blank terminal
        /// ID returns false before the second query, with locationId left empty.
        /// </summary>
        internal static bool GetTerminalIDAndLocationIdByIPAddress(out string terminalId, out string locationId, string ip)
        {
            dtsPAYLinqSettings.tblTerminalDataTable dt = new dtsPAYLinqSettings.tblTerminalDataTable();
            dtsPAYLinqSettingsTableAdapters.tblTerminalTableAdapter da = new dtsPAYLinqSettingsTableAdapters.tblTerminalTableAdapter();
            da.Connection = DBServer.DBCnn;

            terminalId = (string)new dtsPAYLinqSettingsTableAdapters.tblTerminalTableAdapter { Connection = DBServer.DBCnn }.LookUpIDFromIP(ip);

            locationId = string.Empty;
            if (string.IsNullOrWhiteSpace(terminalId))
            {
                return false;
            }

            da.FillByTerminal(dt, terminalId);
            if (dt.Rows.Count == 1 && !string.IsNullOrWhiteSpace(dt[0].locationId))
            {
                locationId = dt[0].locationId;
                return true;
            }
            else if (dt.Rows.Count > 0)
            {
                PayLTool.PayLLogger.WriteCommMsg("BeldeTra.TCPClientReq.GetTerminalIDByIPAddress: IP Address: " + ip + " Duplicate IP addresses found", GlobalParams.PAYLSetup.LogPtree, 1); //multiple ips
                return false;
            }
            else
            {
                PayLTool.PayLLogger.WriteCommMsg("BeldeTra.TCPClientReq.GetTerminalIDByIPAddress: IP Address: " + ip + " IP address not found", GlobalParams.PAYLSetup.LogPtree, 1); //ip not found
                return false;
            }
        }

        /// <summary>
        /// Same two-step lookup as the location variant, but it returns the terminal's port_number.
        /// On any failure port stays 0, and table-pay writes that port into the response it sends.
        /// </summary>
        internal static bool GetTerminalPortByIPAddress(out int port, string ip)
        {
            dtsPAYLinqSettings.tblTerminalDataTable dt = new dtsPAYLinqSettings.tblTerminalDataTable();
            dtsPAYLinqSettingsTableAdapters.tblTerminalTableAdapter da = new dtsPAYLinqSettingsTableAdapters.tblTerminalTableAdapter();
            da.Connection = DBServer.DBCnn;

            string terminalId = (string)new dtsPAYLinqSettingsTableAdapters.tblTerminalTableAdapter().LookUpIDFromIP(ip);

            port = 0;
            if (string.IsNullOrWhiteSpace(terminalId))
            {
                return false;
            }

            da.FillByTerminal(dt, terminalId);
            if (dt.Rows.Count == 1)
            {
                port = dt[0].port_number;
                return true;
            }
            else if (dt.Rows.Count > 0)
            {
                PayLTool.PayLLogger.WriteCommMsg("BeldeTra.TCPClientReq.GetTerminalPortByIPAddress: IP Address: " + ip + " Duplicate IP addresses found", GlobalParams.PAYLSetup.LogPtree, 1); //multiple ips
                return false;
            }
            else
            {
                PayLTool.PayLLogger.WriteCommMsg("BeldeTra.TCPClientReq.GetTerminalPortByIPAddress: IP Address: " + ip + " IP address not found", GlobalParams.PAYLSetup.LogPtree, 1); //ip not found
                return false;
            }
        }

        /// <summary>
        /// Returns a three-element array of IP, port text and terminal ID. All three stay null when
        /// the resolved settings have no TermIP. A blank terminalId asks ClientSettings for its
        /// parameterless default terminal setting.
        /// </summary>
        internal static string[] GetIpPortForTerminalId(string terminalId)
        {
            string[] retVal = new string[3];
            ClientSettings settings = new ClientSettings();
            ClientSettings.CRDBParam crdbParam = new ClientSettings.CRDBParam();

            if (!string.IsNullOrWhiteSpace(terminalId))
            {
                crdbParam = settings.GetTerminalSettingByID(terminalId);
            }
            else
            {
                crdbParam = settings.GetTerminalSettingByID();
            }

            if (!string.IsNullOrWhiteSpace(crdbParam.TermIP))
            {
                retVal[0] = crdbParam.TermIP;
                retVal[1] = crdbParam.PortNumber.ToString();
                retVal[2] = crdbParam.TerminalID;
            }

            return retVal;
        }

        /// <summary>
        /// One two-element entry of ethernet_ip and port text for every row of the terminal table,
        /// in fill order.
        /// </summary>
        private List<string[]> GetIpPortForAllTerminals()
        {
            List<string[]> retVal = new List<string[]>();
            dtsPAYLinqSettingsTableAdapters.tblTerminalTableAdapter da = new dtsPAYLinqSettingsTableAdapters.tblTerminalTableAdapter();
            dtsPAYLinqSettings.tblTerminalDataTable dt = new dtsPAYLinqSettings.tblTerminalDataTable();
            da.Fill(dt);

            foreach (dtsPAYLinqSettings.tblTerminalRow r in dt)
            {
                string[] cSetting = new string[2];
                ClientSettings settings = new ClientSettings();
                cSetting[0] = r.ethernet_ip;
                cSetting[1] = r.port_number.ToString();
                retVal.Add(cSetting);
            }

            return retVal;
        }

        /// <summary>
        /// Maps an authorization code to the payl_trans_id of the first matching response row. It
        /// returns an empty string when there is no match or on an exception. ProcessMessage uses
        /// it to fill trans_id_to_void for voids that carry only an original auth code.
        /// </summary>
        private string GetTransID(string strAuthCodeToVoid)
        {
            string strTransID = string.Empty;
            dtsRequestRespone.tblResponseDataTable tblOld = new dtsRequestRespone.tblResponseDataTable();
            dtsRequestResponeTableAdapters.tblResponseTableAdapter daOld = new dtsRequestResponeTableAdapters.tblResponseTableAdapter();
            try
            {
                daOld.Connection = DBServer.DBCnn;
                tblOld = daOld.GetTransByAuthCode(strAuthCodeToVoid);
                if (tblOld.Rows.Count >= 1)
                {
                    strTransID = tblOld[0].payl_trans_id;

                }
                PayLTool.PayLLogger.WriteCommMsg("trans id retrieved: " + strTransID);
            }
            catch (Exception ex)
            {
                Logger.WriteDebugLog("Thrown exception in GetTransID: " + ex.Message);
            }
            return strTransID;
        }

        /// <summary>
        /// Reads the PL_LOC setting. An exception, including the one raised when no row exists,
        /// yields an empty string.
        /// </summary>
        private string GetInstallationLocationId()
        {
            try
            {
                string strSQL = "SELECT [s_value] FROM [tblServicesExt] WHERE [s_name]='PL_LOC'";
                return (string)DBServer.RunSelectSQL(strSQL).Rows[0][0];
            }
            catch (Exception)
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// A null value becomes an empty string; otherwise each single quote is doubled. For
        /// example, a'b becomes a''b. Nothing else is altered, and callers embed the result inside
        /// quotes in SQL text.
        /// </summary>
        private static string SqlEscape(object value)
        {
            return (Convert.ToString(value) ?? string.Empty).Replace("'", "''");
        }

        /// <summary>
        /// Does nothing when no callback was supplied, which is the case for instances created
        /// internally.
        /// </summary>
        private void InformServerCnnReset()
        {
            if (ConnectionReset != null)
            {
                ConnectionReset(m_strRemoteClientIP);
            }
        }

        /// <summary>
        /// Runs first in every ProcessMessage call. It replaces both tables and both adapters and
        /// seeds one request row and one response row with sentinel values ("BLANK", "-1", "NA").
        /// Later checks test those sentinels to detect tags missing from the message, and
        /// ParseRequestMsg overwrites only the columns whose tags carry a value.
        /// </summary>
        private void InitDBLog()
        {
            m_Request = new dtsRequestRespone.tblRequestDataTable();
            m_Response = new dtsRequestRespone.tblResponseDataTable();
            m_daReq = new dtsRequestResponeTableAdapters.tblRequestTableAdapter();
            m_daResp = new dtsRequestResponeTableAdapters.tblResponseTableAdapter();

            DBServer server = new DBServer();
            m_daReq.Connection = DBServer.DBCnn;
            m_daResp.Connection = DBServer.DBCnn;
            server = null;

            // trans_date uses the fixed dd/MM/yyyy pattern, while trans_time uses the current
            // culture's short time format.
            DateTime dtReq = DateTime.Today;
            m_Request.AddtblRequestRow("1",												   //payl_trans_id
                                       "BLANK",											   //location
                                       "BLANK",											   //register
                                       0,												       //trans_no
                                       "-1",												   //request_type
                                       "NA",												   //action_type
                                       null,												   //req_trans_id
                                       0,													   //amount
                                       null,												   //card_no
                                       null,												   //orig_card_code
                                       null,												   //invoice_no
                                       null,												   //cvm_resp
                                       null,												   //ref_no
                                       null,												   //cashier
                                       null,												   //terminal_no
                                       null,												   //Orig_Auth_Code
                                       null,												   //ip_addresss
                                       null,												   //table_no
                                       null,												   //Ext
                                       dtReq.ToString("dd/MM/yyyy"),						   //trans_date
                                       DateTime.Now.ToShortTimeString(),					   //trans_time
                                       "BLANK",											   //provider
                                       null,												   //terminal_id
                                       null,												   //track2
                                       null,												   //additional_input
                                       null,												   //recpt_customer
                                       null,												   //ack
                                       Guid.Empty,                                             //tablePayTransactionToken
                                       null,                                                //customer
                                       "",                                                //order
                                       false,
                                       false,
                                       "",
                                       "",
                                       "",
                                       "",
                                       "",
                                       "",
                                       "",
                                       "",
                                       0,
                                       "");

            dtsRequestRespone.tblResponseRow drResp = m_Response.NewtblResponseRow();
            drResp.payl_trans_id = "1";                                 //somehow a 1 is required. don't know why
            drResp.location = "BLANK";
            drResp.register = "BLANK";
            drResp.trans_no = 0;
            drResp.request_type = "-1";
            drResp.payl_trn_time = System.DateTime.Now;
            drResp.action_type = "NA";
            // SYS_ERROR is the starting code. ProcessMessage turns a parse failure that is still
            // at SYS_ERROR into INVALID, so only a specific code set by ParseRequestMsg survives
            // the rewrite.
            drResp.resp_code = ((int)RESP_CODE.SYS_ERROR).ToString();
            drResp.card_entry_mode = "U";
            drResp.acked = 0;
            drResp.card_code = string.Empty;
            drResp.provider = "NA";
            drResp.isPartialApproval = false;
            drResp.Demo = false;
            drResp.status_dt = System.DateTime.Now;
            drResp.cashBack = string.Empty;
            drResp.postedToPos = false;
            drResp.tid = string.Empty;
            drResp.cvd_response = string.Empty;

            m_Response.AddtblResponseRow(drResp);
        }

        /// <summary>
        /// Returns true when an earlier request with the same location, register, numeric
        /// req_trans_id, amount, action and request type is still inside its timeout window, and it
        /// either has no response at all, has a fail row with an in-flight message, or has a
        /// response updated within the last 5 seconds. Any exception, including a req_trans_id that
        /// is not numeric, returns false.
        /// </summary>
        private bool IsDuplicateReq()
        {
            dtsRequestRespone.tblRequestDataTable dtReq = new dtsRequestRespone.tblRequestDataTable();
            dtsRequestRespone.tblResponseDataTable dtResp = new dtsRequestRespone.tblResponseDataTable();
            dtsRequestRespone.tblResponseFailDataTable dtRespFail = new dtsRequestRespone.tblResponseFailDataTable();

            BeldeTra.dtsRequestResponeTableAdapters.tblResponseFailTableAdapter daFail = null;

            try
            {
                daFail = new BeldeTra.dtsRequestResponeTableAdapters.tblResponseFailTableAdapter();

                // The DBServer instance is created and dropped at once; both connections come from
                // the static DBServer.DBCnn.
                DBServer server = new DBServer();
                daFail.Connection = DBServer.DBCnn;
                m_daResp.Connection = DBServer.DBCnn;
                server = null;

                Logger.WriteDebugLog("Check for duplicate: " + m_Request[0].req_trans_id +
                                         " dtReq: " + dtReq +
                                         " Location: " + m_Request[0].location +
                                         " Register: " + m_Request[0].register +
                                         " amount: " + m_Request[0].amount +
                                         " ActionType: " + m_Request[0].action_type +
                                         " RequestType: " + m_Request[0].request_type +
                                         "");

                // Convert.ToInt32 throws for a req_trans_id that is not numeric, and the catch
                // below then reports not a duplicate.
                m_daReq.GetDuplicateRequests(dtReq,
                                              m_Request[0].location,
                                              m_Request[0].register,
                                              Convert.ToInt32(m_Request[0].req_trans_id),
                                              m_Request[0].amount,
                                              m_Request[0].action_type,
                                              m_Request[0].request_type);

                Logger.WriteDebugLog("Check for duplicate.  req_trans_id OK");

                if (dtReq.Count != 0)
                {
                    Logger.WriteDebugLog("Multiple Requests: ");
                    bool blnRequestMismatch; //for card payments only. csr doesn't always start with matching card nos
                    for (int i = 0; i < dtReq.Count; i++)
                    {
                        //initialize
                        blnRequestMismatch = false;

                        // For gift requests (request type 10) with action 00, 10 or 30, a supplied
                        // card number or void target that differs from the earlier row makes that
                        // row a different request, so it is skipped.
                        if (m_Request[0].request_type == "10")
                        {
                            if (m_Request[0].action_type == "00")
                            {
                                if (!string.IsNullOrEmpty(m_Request[0].card_no))
                                {
                                    if (m_Request[0].card_no != dtReq[i].card_no)
                                        blnRequestMismatch = true;
                                }
                            }

                            if (m_Request[0].action_type == "10")
                            {
                                if (!string.IsNullOrEmpty(m_Request[0].card_no))
                                {
                                    if (m_Request[0].card_no != dtReq[i].card_no)
                                        blnRequestMismatch = true;
                                }
                            }

                            if (m_Request[0].action_type == "30")
                            {
                                if (!string.IsNullOrEmpty(m_Request[0].trans_id_to_void))
                                {
                                    if (m_Request[0].trans_id_to_void != dtReq[i].trans_id_to_void)
                                        blnRequestMismatch = true;
                                }
                            }
                        }

                        //OTHER REQUEST
                        if (!blnRequestMismatch)
                        {
                            //check those that do not match the starting count
                            DateTime dtReqTime = Convert.ToDateTime(dtReq[i].payl_trans_id.Substring(5, 2) + ":" + dtReq[i].payl_trans_id.Substring(7, 2) + ":" + dtReq[i].payl_trans_id.Substring(9, 2));
                            // The earlier request's time of day comes from characters 5–10 of its
                            // payl_trans_id, the HHmmss part of the PAYLinqTransID layout. For
                            // example, characters 5–10 of "0904509050703" are 090507, giving
                            // 09:05:07. Adding a CrDbTransTimeOut of 60000 ms gives 09:06:07.
                            dtReqTime = dtReqTime.AddMilliseconds(GlobalParams.PAYLSetup.CrDbTransTimeOut); // maximum time to wait
                            // Only times of day are compared; the earlier request still counts
                            // while its window end (09:06:07 in the example) is at or after the
                            // current time of day.
                            TimeSpan tspReqTime = dtReqTime.TimeOfDay;
                            dtReqTime = System.DateTime.Now;
                            TimeSpan tspNowTime = dtReqTime.TimeOfDay;

                            //check only duplicate requests that are incomplete
                            if (tspReqTime >= tspNowTime)
                            {
                                //see if the request has a resonse
                                object objResult = m_daResp.GetDuplicateResponse(dtReq[i].payl_trans_id);
                                // A null result means the earlier request has no successful
                                // response row, so the fail table is consulted next.
                                if (objResult == null)
                                {
                                    //no successful response
                                    //check if there was an error response
                                    Logger.WriteDebugLog("No Successful response");
                                    objResult = daFail.GetDuplicateResponseFail(dtReq[i].payl_trans_id);

                                    if (objResult != null)
                                    {
                                        // The fail value comes back as code and message joined by
                                        // a pipe. RemoveEmptyEntries makes both "code|msg" and
                                        // "code||msg" split into exactly two parts.
                                        string[] strResult = Convert.ToString(objResult).Split(new string[] { "|" }, StringSplitOptions.RemoveEmptyEntries);    //resp_code||resp_msg
                                        // A request that has only logged its start carries the
                                        // "System Failure" placeholder written by
                                        // SaveFailResponseToDB(true). The two other prefixes are
                                        // in-flight messages, so a matching fail row marks the
                                        // request as still running.
                                        if (strResult[0] == ((int)RESP_CODE.SYS_ERROR).ToString()
                                            &&
                                            (strResult[1].StartsWith("System Failure") ||
                                             strResult[1].StartsWith("Request has been sent to processor") ||
                                             strResult[1].StartsWith("Response received from processor")))
                                        {
                                            Logger.WriteErrorLog("Duplicate request; Trans ID: " + m_Request[0].req_trans_id +
                                                                     " dtReq: " + dtReq +
                                                                     " Location: " + m_Request[0].location +
                                                                     " Register: " + m_Request[0].register +
                                                                     " amount: " + m_Request[0].amount +
                                                                     "");
                                            return true;
                                        }
                                    }
                                    else
                                    {
                                        //trans just started

                                        Logger.WriteErrorLog("Duplicate request; Trans ID: " + m_Request[0].req_trans_id +
                                                                     " dtReq: " + dtReq +
                                                                     " Location: " + m_Request[0].location +
                                                                     " Register: " + m_Request[0].register +
                                                                     " amount: " + m_Request[0].amount +
                                                                     "");
                                        // No fail row at all means the earlier request has just
                                        // started, which also counts as a duplicate.
                                        return true;
                                    }
                                }
                                else
                                {
                                    // The earlier request already has a response; it counts as a
                                    // duplicate only when that response was updated very recently.
                                    objResult = m_daResp.GetDuplicateTime(dtReq[i].payl_trans_id);
                                    Logger.WriteDebugLog("Last update: " + Convert.ToString(objResult));

                                    DateTime dtLastUpdatedResp = Convert.ToDateTime(objResult);
                                    // If the last update was 10:00:00, a retry at 10:00:04 is a
                                    // duplicate and one at 10:00:06 is not.
                                    if (dtLastUpdatedResp.AddSeconds(5) > System.DateTime.Now)
                                    {
                                        Logger.WriteErrorLog("Duplicate request; Trans ID: " + m_Request[0].req_trans_id +
                                                                     " dtReq: " + dtReq +
                                                                     " Location: " + m_Request[0].location +
                                                                     " Register: " + m_Request[0].register +
                                                                     " amount: " + m_Request[0].amount +
                                                                     "");
                                        return true;
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.WriteDebugLog("Thrown exception in IsDuplicateReq: " + ex.Message);
            }
            return false;
        }

        /// <summary>
        /// True when at least one configured platform has gift cards enabled. ProcessAddInRequest
        /// reports this value as EnableGiftCardOptions.
        /// </summary>
        private bool IsRenvoliaGiftCardEnabled() => GlobalParams.Platforms.Values.Where(x => x.PlatformEnabled.GiftCard).ToList().Count > 0;

        /// <summary>
        /// For an address literal, the client is local when it is loopback or equals one of this
        /// host's IPv4 addresses. For other text, the host name from a DNS lookup of the remote
        /// name must contain the host name of localhost. Any DNS or parsing exception is logged and
        /// yields false.
        /// </summary>
        internal bool IsLocalPAYLinq()
        {
            bool IsLocalPAYLinq = false;
            try
            {
                if (IPAddress.TryParse(m_strRemoteClientIP, out IPAddress remoteClientIP))
                {
                    IsLocalPAYLinq = IPAddress.IsLoopback(remoteClientIP)
                                     ||
                                     (Dns.GetHostEntry(Dns.GetHostName())
                                        .AddressList.Where(x => x.AddressFamily == System.Net.Sockets.AddressFamily.InterNetwork &&
                                                                x.ToString().Equals(remoteClientIP.ToString()))
                                        .Count() > 0);
                }
                else
                {
                    IsLocalPAYLinq = (Dns.GetHostEntry(m_strRemoteClientIP)).HostName.IndexOf((Dns.GetHostEntry("localhost")).HostName) >= 0;
                }
            }
            catch (Exception e)
            {
                Logger.WriteErrorLog(e.ToString());
                IsLocalPAYLinq = false;
            }

            return IsLocalPAYLinq;
        }

        /// <summary>
        /// Fills the seeded request row from the message's XML tags, checks the mandatory fields,
        /// and, for requests that will be logged, resolves location and register from the client
        /// address. Returns false for any missing field or exception; some failures also set a
        /// specific resp_code in the response row.
        /// </summary>
        private bool ParseRequestMsg(string MsgData, bool noTransLogging = false)
        {
            try
            {
                Logger.WriteDebugLog("msgdata: " + MsgData);

                //clean msgdata
                for (int i = 0; i < m_Request.Columns.Count; i++)
                {
                    // Each request column is read from the tag of the same name. An absent tag
                    // yields the "" default, and the seeded value then stays in place.
                    string columnValue = MsgTool.GetXMLTagValue(MsgData, m_Request.Columns[i].ColumnName, "");
                    string columnNodeAndValue = MsgTool.GetXMLNodeAndValue(MsgData, m_Request.Columns[i].ColumnName);

                    if (m_Request.Columns[i].ColumnName.ToLower() == "order" &&
                        !string.IsNullOrWhiteSpace(columnValue))
                    {
                        XmlDocument oXmlDoc = new XmlDocument();
                        oXmlDoc.AppendChild(oXmlDoc.CreateElement("Order")); // Create Root
                        // Line breaks are removed and the order's child elements become trimmed
                        // text joined by commas. For example, <I>a</I><I> b </I> is stored as
                        // "a,b".
                        oXmlDoc["Order"].InnerXml = columnValue.Replace("\r\n", string.Empty);
                        List<string> orderLines = new List<string>();
                        foreach (XmlNode orderLine in oXmlDoc.ChildNodes[0])
                        {
                            orderLines.Add(orderLine.InnerText.Trim());
                        }
                        m_Request[0][i] = string.Join(",", orderLines);
                    }
                    else if (m_Request.Columns[i].ColumnName.ToLower() == "customer" &&
                             !string.IsNullOrWhiteSpace(columnNodeAndValue))
                    {
                        // The customer column keeps the whole XML node with its value, not just
                        // the text.
                        m_Request[0].customer = columnNodeAndValue;
                    }
                    else
                    {
                        //round amount
                        if (m_Request.Columns[i].ColumnName.ToLower() == "amount" && !string.IsNullOrEmpty(columnValue))
                            columnValue = Math.Round(Convert.ToDouble(columnValue), 0).ToString();

                        // Empty tags leave the InitDBLog default in place. An empty gprs_id takes
                        // whatever register holds when that column is reached, which depends on
                        // column order.
                        if (!string.IsNullOrEmpty(columnValue))
                            m_Request[0][i] = columnValue;
                        else if (m_Request.Columns[i].ColumnName.ToLower() == "gprs_id") m_Request[0][i] = m_Request[0].register;
                    }
                }

                // A request_type still at "-1" means the tag was missing. Only acknowledgements
                // (action 40) may omit it; the internal ack messages built in this file carry only
                // ACTION_TYPE and REQ_TRANS_ID.
                if (m_Request[0].request_type == "-1" && m_Request[0].action_type != "40")
                {
                    return false; //no request type
                }

                // An action_type still at the seeded "NA" means the tag was missing, so the
                // message is rejected.
                if (m_Request[0].action_type == "NA")
                {
                    return false;
                }

                //set provider
                if (m_Request[0].request_type == "30")
                    m_Request[0].provider = GlobalParams.TABLEPAYSetup.Provider;
                else if (m_Request[0].request_type == "00")
                    m_Request[0].provider = GlobalParams.DefaultCRDBProvider;

                // The token must be in GUID format; any other text makes the Guid constructor
                // throw, and the catch returns false.
                string strTablePayTransactionToken = MsgTool.GetXMLTagValue(MsgData, "TABLE_PAY_TRANSACTION_TOKEN", "");
                if (!string.IsNullOrWhiteSpace(strTablePayTransactionToken))
                {
                    m_Request[0].tablePayTransactionToken = new Guid(strTablePayTransactionToken);
                }

                //check for number of mandatory fields
                if (GlobalParams.TransNoIsRequired(m_Request[0].request_type, m_Request[0].action_type))
                {
                    if ((m_Request[0].Istrans_id_to_voidNull() || m_Request[0].trans_id_to_void == string.Empty) && string.IsNullOrEmpty(m_Request[0].Orig_Auth_Code))
                    {
                        return false;
                    }
                }

                // A trans-number post (98/23) needs the original ID in req_trans_id and a non-zero
                // trans_no.
                if (m_Request[0].request_type == "98" && m_Request[0].action_type == "23")
                {
                    if (m_Request[0].Isreq_trans_idNull() || m_Request[0].req_trans_id == string.Empty)
                    {
                        return false;
                    }

                    if (m_Request[0].Istrans_noNull() || m_Request[0].trans_no == 0)
                    {
                        return false;
                    }
                }

                // An acknowledgement needs req_trans_id, which carries the payl_trans_id to
                // acknowledge.
                if (m_Request[0].action_type == "40")
                {
                    if (m_Request[0].Isreq_trans_idNull() || m_Request[0].req_trans_id == string.Empty)
                    {
                        return false;
                    }
                }

                //parse both register and login to validate if really from POS or GUI
                //assign default values if needed for both login and register
                if (!noTransLogging &&
                    (GlobalParams.LogToRequest(m_Request[0].request_type, m_Request[0].action_type, "", "") ||
                     GlobalParams.LogToResponse(m_Request[0].request_type, m_Request[0].action_type, "", "")))
                {
                    // Table-pay requests under the PattType setting checked here take terminal and
                    // location from the request's ip_address instead of from registers.
                    if (m_Request[0].request_type == "30" &&
                        !Convert.ToBoolean(GlobalParams.TABLEPAYSetup.PattType))
                    {
                        m_Request[0].terminal_no = (string)new dtsPAYLinqSettingsTableAdapters.tblTerminalTableAdapter().LookUpIDFromIP(m_Request[0].ip_address);
                        m_Request[0].location = (string)new dtsPAYLinqSettingsTableAdapters.tblTerminalTableAdapter().LookUpLocationIDFromIP(m_Request[0].ip_address);
                    }
                    else if (!(m_Request[0].request_type == "30") &&
                             !(m_Request[0].request_type == "98" && m_Request[0].action_type == "23"))
                    {
                        // Resolution runs only while location or register is still at "BLANK" and
                        // a socket exists, so internal instances skip it.
                        if ((m_Request[0].register == "BLANK" || m_Request[0].location == "BLANK") && m_objClient != null)
                        {
                            if (m_Request[0].ip_address == "BLANK")
                            {
                                PayLTool.PayLLogger.WriteCommMsg("BeldeTra.tcpClientREq.ParseRequestMsg: IP not found",
                                                                 GlobalParams.PAYLSetup.LogPtree,
                                                                 1);
                                m_Request[0].ip_address = m_objClient.Client.RemoteEndPoint.ToString().Substring(0, m_objClient.Client.RemoteEndPoint.ToString().IndexOf(":")); //override with remote endpoint
                            }

                            PayLTool.PayLLogger.WriteCommMsg("BeldeTra.tcpClientREq.ParseRequestMsg: IP assigned: " + m_Request[0].ip_address,
                                                             GlobalParams.PAYLSetup.LogPtree,
                                                             1);

                            string strLoc;
                            string strReg;
                            // Three attempts in turn: the address in the message, then the actual
                            // remote endpoint, then the loopback and host-address forms swapped
                            // for each other.
                            if (GetLocRegFromIP(out strLoc, out strReg, m_Request[0].ip_address))
                            {
                                m_Request[0].location = strLoc;
                                m_Request[0].register = strReg;
                            }
                            else
                            {
                                m_Request[0].ip_address = m_objClient.Client.RemoteEndPoint.ToString().Substring(0, m_objClient.Client.RemoteEndPoint.ToString().IndexOf(":")); //override with remote endpoint
                                if (GetLocRegFromIP(out strLoc, out strReg, m_Request[0].ip_address))
                                {
                                    m_Request[0].location = strLoc;
                                    m_Request[0].register = strReg;
                                }
                                else
                                {
                                    string strHostName = Dns.GetHostName();
                                    IPHostEntry ipHost = Dns.GetHostEntry(strHostName);
                                    // After the loop, strHostName holds the last IPv4 address of
                                    // this host, or the host name when there is none.
                                    foreach (IPAddress ip in ipHost.AddressList.Where(x => x.AddressFamily == System.Net.Sockets.AddressFamily.InterNetwork))
                                    {
                                        strHostName = ip.ToString();
                                    }

                                    // A register configured under the host's LAN address can then
                                    // match a loopback client, and the reverse also holds.
                                    if (m_Request[0].ip_address == "127.0.0.1")
                                    {
                                        m_Request[0].ip_address = strHostName;
                                    }
                                    else if (m_Request[0].ip_address == strHostName)
                                    {
                                        m_Request[0].ip_address = "127.0.0.1";
                                    }

                                    PayLTool.PayLLogger.WriteCommMsg("BeldeTra.tcpClientREq.ParseRequestMsg: IP assigned: " + m_Request[0].ip_address,
                                                         GlobalParams.PAYLSetup.LogPtree,
                                                         1);

                                    if (GetLocRegFromIP(out strLoc, out strReg, m_Request[0].ip_address))
                                    {
                                        m_Request[0].location = strLoc;
                                        m_Request[0].register = strReg;
                                    }
                                }
                            }
                        }

                        if (m_Request[0].action_type == "30")
                        {
                            // A void without req_trans_id gets a fixed default so that the
                            // required check further down passes.
                            if (m_Request[0].Isreq_trans_idNull() || m_Request[0].req_trans_id == string.Empty)
                            {
                                //assign default request trans id
                                m_Request[0].req_trans_id = "1111";
                            }
                        }

                        // Actions 51 and 58 may proceed without a location or register; all others
                        // fail with LOC_REG_REQD while either is still "BLANK".
                        if (m_Request[0].action_type != "51" &&
                             m_Request[0].action_type != "58")
                        {
                            if (m_Request[0].location == "BLANK")
                            {
                                m_Response[0].resp_code = ((int)RESP_CODE.LOC_REG_REQD).ToString();
                                return false;
                            }
                            if (m_Request[0].register == "BLANK")
                            {
                                m_Response[0].resp_code = ((int)RESP_CODE.LOC_REG_REQD).ToString();
                                return false;
                            }
                        }
                    }

                    if (m_Request[0].action_type != "51" &&
                             m_Request[0].action_type != "58")
                    {
                        // Outside actions 51 and 58, a missing req_trans_id is also reported with
                        // LOC_REG_REQD.
                        if (m_Request[0].Isreq_trans_idNull() || m_Request[0].req_trans_id == string.Empty)
                        {
                            m_Response[0].resp_code = ((int)RESP_CODE.LOC_REG_REQD).ToString();
                            return false;
                        }
                    }

                    // Copies the terminal number and table number into the response so that the
                    // reply carries them back.
                    if (!string.IsNullOrEmpty(m_Request[0].terminal_no))
                    {
                        m_Response[0].device_id = m_Request[0].terminal_no;
                    }

                    if (!string.IsNullOrEmpty(m_Request[0].table_no))
                    {
                        m_Response[0].table_no = m_Request[0].table_no;
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.WriteErrorLog(ex.ToString());
                return false;
            }

            return true;
        }

        /// <summary>
        /// Builds the transaction ID from Julian-calendar fields of the current time: two-digit
        /// year, three-digit day of year, HHmmss, then the counter. For example, day 45 at 09:05:07
        /// with counter 3 gives YY04509050703. The Julian calendar's year and day can differ from
        /// the Gregorian ones for the same instant.
        /// </summary>
        internal static string PAYLinqTransID()
        {
            // The static counter is shared by every instance. It is incremented before use, wraps
            // to 1 after exceeding 100, and is formatted with at least two digits.
            m_intRequestCounter++;
            if (m_intRequestCounter > 100) m_intRequestCounter = 1;

            DateTime dt = System.DateTime.Now;
            System.Globalization.JulianCalendar cal = new JulianCalendar();
            return cal.GetYear(dt).ToString().PadLeft(4, '0').Substring(2, 2) +
                   cal.GetDayOfYear(dt).ToString("000") +
                   cal.GetHour(dt).ToString("00") +
                   cal.GetMinute(dt).ToString("00") +
                   cal.GetSecond(dt).ToString("00") +
                   m_intRequestCounter.ToString("00");
        }

        /// <summary>
        /// Handles an add-in request by checking its Has flags in a fixed order, so the first
        /// matching kind wins. The reply is sent raw on the socket, without TRANS wrapping.
        /// Internal instances run the batch-close, last-terminal-transaction and void messages and
        /// their responses are translated into the reply. Anything unmatched is treated as a
        /// runtime configuration update.
        /// </summary>
        internal void ProcessAddInRequest(string data)
        {
            ProcessorRuntimeConfigurationUpdate addRequest = new ProcessorRuntimeConfigurationUpdate();
            addRequest.Xml = data;

            if (addRequest.HasGetConfiguration)
            {
                try
                {
                    ProcessorRuntimeConfiguration pConfig = new ProcessorRuntimeConfiguration();

                    if (GlobalParams.CRDBPlatform != null)
                    {
                        // The add-in option flag is copied only when a credit/debit platform
                        // exists; otherwise it keeps its default.
                        pConfig.EnableQuanedorProcessorOptions = GlobalParams.CRDBPlatform.PlatformAvailable.AddInSupport;
                    }
                    pConfig.EnableGiftCardOptions = IsRenvoliaGiftCardEnabled();
                    pConfig.UseOfflineMode = PAYLinqSvc.m_RuntimeConfiguration.IsOffline;
                    pConfig.UseManualCardEntryMode = PAYLinqSvc.m_RuntimeConfiguration.ForceManualCardEntry;
                    pConfig.OfflineAuthorizationNumber = PAYLinqSvc.m_RuntimeConfiguration.OfflineAuthorizationNumber;
                    pConfig.IsStandaloneInstall = PAYLinqSvc.IsStandaloneInstall();

                    m_objClient.Client.Send(Encoding.UTF8.GetBytes(pConfig.Xml));
                }
                catch (Exception)
                {
                    m_objClient.Client.Send(Encoding.UTF8.GetBytes("An error occured processing Get Configuration request"));
                }
            }
            else if (addRequest.HasGetLastReceipt ||
                     addRequest.HasLastReceiptForRegisterId)
            {
                try
                {
                    string sql = string.Empty;
                    // With a register ID, only that register's receipts count. Both queries return
                    // the newest customer receipt by payl_trn_time.
                    if (!string.IsNullOrWhiteSpace(addRequest.LastReceiptForRegisterId))
                    {
                        sql = $"SELECT TOP 1 \r\n    receipt_data\r\nFROM \r\n    [tblResponse] response JOIN [tblReceipt] receipt ON response.payl_trans_id=receipt.payl_trans_id\r\nWHERE \r\n    [receipt].[type]='CUST' \r\n    AND [response].[register]='{SqlEscape(addRequest.LastReceiptForRegisterId)}' ORDER BY [response].[payl_trn_time] DESC";
                    }
                    else
                    {
                        sql = "SELECT TOP 1 \r\n    receipt_data\r\nFROM \r\n    [tblResponse] response JOIN [tblReceipt] receipt ON response.payl_trans_id=receipt.payl_trans_id\r\nWHERE \r\n    [receipt].[type]='CUST' ORDER BY [response].[payl_trn_time] DESC";
                    }
                    DataTable dt = DBServer.RunSelectSQL(sql);

                    // Anything other than exactly one row with one column, such as an empty table,
                    // replies "No receipt found".
                    if (dt.Rows.Count == 1 && dt.Columns.Count == 1)
                    {
                        m_objClient.Client.Send(Encoding.UTF8.GetBytes(dt.Rows[0][0].ToString()));
                    }
                    else
                    {
                        m_objClient.Client.Send(Encoding.UTF8.GetBytes("No receipt found"));
                    }
                }
                catch (Exception)
                {
                    m_objClient.Client.Send(Encoding.UTF8.GetBytes("An error occured processing Get Last Receipt request"));
                }
            }
            else if (addRequest.HasGetTerminalIds)
            {
                try
                {
                    string sql = "SELECT [terminal_id] FROM [tblTerminal] WHERE [isDeleted]=0";
                    DataTable dt = DBServer.RunSelectSQL(sql);

                    string responseMessage = string.Empty;

                    foreach (DataRow dr in dt.Rows)
                    {
                        // Each ID is prefixed with a comma and the leading comma is trimmed before
                        // sending. For example, IDs A and B give ",A,B", which is sent as "A,B" in
                        // ASCII.
                        responseMessage += string.Format(",{0}", (string)dr[0]);
                    }

                    m_objClient.Client.Send(Encoding.ASCII.GetBytes(responseMessage.Trim(new char[] { ',' })));
                }
                catch (Exception)
                {
                    m_objClient.Client.Send(Encoding.UTF8.GetBytes(string.Empty));
                }
            }
            else if (addRequest.HasCloseBatchForRegisterId)
            {
                try
                {
                    if (string.IsNullOrWhiteSpace(addRequest.CloseBatchForRegisterId))
                    {
                        m_objClient.Client.Send(Encoding.UTF8.GetBytes("Register Id not provided or not configured"));
                    }

                    dtsPAYLinqSettingsTableAdapters.tblTerminalTableAdapter da = new dtsPAYLinqSettingsTableAdapters.tblTerminalTableAdapter();
                    dtsPAYLinqSettings.tblTerminalDataTable dt = new dtsPAYLinqSettings.tblTerminalDataTable();
                    da.Connection = DBServer.DBCnn;

                    // The batch close needs exactly one terminal row for the register, with a
                    // non-null terminal_id.
                    da.FillByRegisterCode(dt, addRequest.CloseBatchForRegisterId);
                    if (dt.Rows.Count == 1 && (dt.Rows[0]["terminal_id"] != DBNull.Value))
                    {
                        string terminalId = (string)dt.Rows[0]["terminal_id"];
                        string locationId = (string)dt.Rows[0]["locationId"];
                        string merchantRegisterId = dt.Rows[0]["merchantTerminalId"] != DBNull.Value ? (string)dt.Rows[0]["merchantTerminalId"] : string.Empty;

                        // Builds a batch close (00/51) with the terminal, location, register and
                        // the merchant register ID as a custom parameter, then runs it on an
                        // internal instance.
                        string batchCloseMessage = $"<TRANS><REQUEST_TYPE>00</REQUEST_TYPE><ACTION_TYPE>51</ACTION_TYPE><TERMINAL_NO>{terminalId}</TERMINAL_NO><LOCATION>{locationId}</LOCATION><REGISTER>{addRequest.CloseBatchForRegisterId}</REGISTER><CUSTOMPARAM><MERCHANTREGISTERID>{merchantRegisterId}</MERCHANTREGISTERID></CUSTOMPARAM></TRANS>";
                        TCPClientReq oReq = new TCPClientReq();
                        oReq.ProcessMessage(batchCloseMessage);

                        // A resp_code of "0" sends the merchant receipt prefixed RECEIPT:; any
                        // other code sends the message prefixed ERROR:.
                        if (oReq.m_Response[0].resp_code == "0")
                        {
                            m_objClient.Client.Send(Encoding.UTF8.GetBytes($"RECEIPT:{oReq.m_Response[0].recpt_merchant}"));
                        }
                        else
                        {
                            m_objClient.Client.Send(Encoding.UTF8.GetBytes($"ERROR:{oReq.m_Response[0].resp_msg}"));
                        }
                    }
                    else
                    {
                        m_objClient.Client.Send(Encoding.UTF8.GetBytes($"ERROR:Unable to determine terminal for register {addRequest.CloseBatchForRegisterId}"));
                    }
                }
                catch (Exception)
                {
                    m_objClient.Client.Send(Encoding.UTF8.GetBytes("ERROR:An error occured processing Batch Close request"));
                }
            }
            else if (addRequest.HasGetLastRenvoliaTransaction)
            {
                TransactionDetail detail = new TransactionDetail();
                try
                {
                    // The left join keeps requests that have no response; they are reported as
                    // "Incomplete" below.
                    string sql = "SELECT TOP 1 \r\n [req].[payl_trans_id], [resp].[card_no], [resp].[card_type], [req].[action_type], [resp].[processed_amt], [resp].[provider_trans_id], [resp].[resp_code], [req].[req_trans_id], [resp].[trans_date], [resp].[trans_time] \r\nFROM \r\n[tblRequest] [req] LEFT JOIN [tblResponse] [resp] ON [req].[payl_trans_id]=[resp].[payl_trans_id] ";
                    string filter = string.Empty;

                    if (!string.IsNullOrWhiteSpace(addRequest.LocationId))
                    {
                        filter += string.Format(" AND [req].[location]='{0}'", SqlEscape(addRequest.LocationId));
                    }

                    if (!string.IsNullOrWhiteSpace(addRequest.RegisterId))
                    {
                        filter += string.Format(" AND [req].[register]='{0}'", SqlEscape(addRequest.RegisterId));
                    }

                    if (!string.IsNullOrEmpty(filter))
                    {
                        // Each filter piece starts with " AND", and Substring(4) removes the first
                        // one. For example, " AND [req].[location]='X'" becomes "
                        // [req].[location]='X'".
                        sql += " WHERE " + filter.Substring(4);
                    }

                    // The ID starts with year, day and time digits, so descending text order puts
                    // the most recent request first.
                    sql += " ORDER BY [req].[payl_trans_id] DESC";

                    DataTable dt = DBServer.RunSelectSQL(sql);

                    if (dt == null || dt.Rows.Count == 0)
                    {
                        detail.Result = "No transaction found";
                    }
                    else
                    {
                        if (dt.Rows[0]["processed_amt"] != DBNull.Value)
                        {
                            detail.Amount = Convert.ToInt32(dt.Rows[0]["processed_amt"]);
                        }

                        if (dt.Rows[0]["provider_trans_id"] != DBNull.Value)
                        {
                            detail.AuthCode = (string)dt.Rows[0]["provider_trans_id"];
                        }

                        if (dt.Rows[0]["card_no"] != DBNull.Value)
                        {
                            detail.CardNumber = (string)dt.Rows[0]["card_no"];
                        }

                        if (dt.Rows[0]["card_type"] != DBNull.Value)
                        {
                            detail.CardType = (string)dt.Rows[0]["card_type"];
                        }

                        detail.Location = addRequest.LocationId;
                        detail.Register = addRequest.RegisterId;

                        if (dt.Rows[0]["resp_code"] != DBNull.Value)
                        {
                            detail.Result = (string)dt.Rows[0]["resp_code"];
                        }
                        else
                        {
                            detail.Result = "Incomplete";
                        }

                        if (dt.Rows[0]["trans_date"] != DBNull.Value)
                        {
                            detail.TransDate = (string)dt.Rows[0]["trans_date"];
                        }

                        if (dt.Rows[0]["trans_time"] != DBNull.Value)
                        {
                            detail.TransTime = (string)dt.Rows[0]["trans_time"];
                        }

                        if (dt.Rows[0]["action_type"] != DBNull.Value)
                        {
                            detail.TransType = (string)dt.Rows[0]["action_type"];
                        }

                        if (!string.IsNullOrWhiteSpace(detail.Result))
                        {
                            // Response code "0" becomes "Success" and any other code becomes
                            // "Error (code)".
                            switch (detail.Result)
                            {
                                case "0":
                                    detail.Result = "Success";
                                    break;
                                default:
                                    detail.Result = "Error (" + detail.Result + ")";
                                    break;
                            }
                        }

                        if (!string.IsNullOrWhiteSpace(detail.TransType))
                        {
                            // Known action codes are turned into readable names; other codes are
                            // left as they are.
                            switch (detail.TransType)
                            {
                                case "00":
                                    detail.TransType = "Purchase";
                                    break;
                                case "10":
                                    detail.TransType = "Refund";
                                    break;
                                case "30":
                                    detail.TransType = "Void";
                                    break;
                                case "04":
                                    detail.TransType = "FORCEAUTH";
                                    break;
                                case "53":
                                    detail.TransType = "Batch Close";
                                    break;
                            }
                        }
                    }
                }
                catch
                {
                    detail.Result = "Error retrieving detail";
                }

                m_objClient.Client.Send(Encoding.UTF8.GetBytes(detail.XmlData));
            }
            else if (addRequest.HasGetLastTerminalTransaction)
            {
                TransactionDetail detail = new TransactionDetail();
                try
                {
                    // Action 56 runs on an internal instance. Using DateTime.Now.Ticks as
                    // req_trans_id gives each such request a fresh ID.
                    var msg = $"<TRANS><REQUEST_TYPE>00</REQUEST_TYPE><ACTION_TYPE>56</ACTION_TYPE><LOCATION>{addRequest.LocationId}</LOCATION><REGISTER>{addRequest.RegisterId}</REGISTER><REQ_TRANS_ID>{DateTime.Now.Ticks}</REQ_TRANS_ID></TRANS>";

                    TCPClientReq req = new TCPClientReq();
                    req.ProcessMessage(msg);

                    if (req.m_Response.Rows.Count == 0)
                    {
                        detail.Result = "Terminal Trans not found";
                    }
                    else
                    {
                        var drw = req.m_Response.Rows[0];
                        if (drw["processed_amt"] != DBNull.Value)
                        {
                            detail.Amount = Convert.ToInt32(drw["processed_amt"]);
                        }

                        if (drw["provider_trans_id"] != DBNull.Value)
                        {
                            detail.AuthCode = (string)drw["provider_trans_id"];
                        }

                        if (drw["card_no"] != DBNull.Value)
                        {
                            detail.CardNumber = (string)drw["card_no"];
                        }

                        if (drw["card_type"] != DBNull.Value)
                        {
                            detail.CardType = (string)drw["card_type"];
                        }

                        detail.Location = addRequest.LocationId;
                        detail.Register = addRequest.RegisterId;

                        if (drw["resp_code"] != DBNull.Value)
                        {
                            detail.Result = (string)drw["resp_code"];
                        }

                        if (drw["trans_date"] != DBNull.Value)
                        {
                            detail.TransDate = (string)drw["trans_date"];
                        }

                        if (drw["trans_time"] != DBNull.Value)
                        {
                            detail.TransTime = (string)drw["trans_time"];
                        }

                        // TransType is filled from resp_msg, and only when trans_date, trans_time
                        // and action_type are all present.
                        if (drw["trans_date"] != DBNull.Value && drw["trans_time"] != DBNull.Value)
                        {
                            if (drw["action_type"] != DBNull.Value)
                            {
                                detail.TransType = (string)drw["resp_msg"];
                            }
                        }

                        if (!string.IsNullOrWhiteSpace(detail.Result))
                        {
                            switch (detail.Result)
                            {
                                case "0":
                                    detail.Result = "Success";
                                    break;
                                default:
                                    detail.Result = "Error (" + detail.Result + ")";
                                    break;
                            }
                        }

                        if (!string.IsNullOrWhiteSpace(detail.TransType))
                        {
                            switch (detail.TransType)
                            {
                                case "00":
                                    detail.TransType = "Purchase";
                                    break;
                                case "10":
                                    detail.TransType = "Refund";
                                    break;
                                case "30":
                                    detail.TransType = "Void";
                                    break;
                                case "04":
                                    detail.TransType = "FORCEAUTH";
                                    break;
                                case "53":
                                    detail.TransType = "Batch Close";
                                    break;
                            }
                        }
                    }
                }
                catch
                {
                    detail.Result = "Error retrieving detail";
                }

                m_objClient.Client.Send(Encoding.UTF8.GetBytes(detail.XmlData));
            }
            else if (addRequest.HasVoidLastTerminalTransaction)
            {
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.INFO, $"Runtime Configuration Update: Void last Terminal transaction for Location {addRequest.LocationId}, Register {addRequest.RegisterId}, Terminal ID {addRequest.TerminalId}");
                // Location and register are both required; the void (00/32) then runs on an
                // internal instance and its Success value is sent as "True" or "False".
                if (string.IsNullOrWhiteSpace(addRequest.LocationId) ||
                    string.IsNullOrWhiteSpace(addRequest.RegisterId))
                {
                    m_objClient.Client.Send(Encoding.UTF8.GetBytes("Error: Location Id and Register Id required for Void Last Terminal Transaction"));
                }
                else
                {
                    var msg = $"<TRANS><REQUEST_TYPE>00</REQUEST_TYPE><ACTION_TYPE>32</ACTION_TYPE><LOCATION>{addRequest.LocationId}</LOCATION><REGISTER>{addRequest.RegisterId}</REGISTER><REQ_TRANS_ID>{DateTime.Now.Ticks}</REQ_TRANS_ID></TRANS>";
                    TCPClientReq req = new TCPClientReq();
                    req.ProcessMessage(msg);
                    m_objClient.Client.Send(Encoding.UTF8.GetBytes(req.Success.ToString()));
                }
            }
            else
            {
                try
                {
                    // Applies the runtime update and replies "True", or "False" when any step
                    // throws.
                    ProcessConfigurationRuntimeUpdateRequest(addRequest);

                    m_objClient.Client.Send(Encoding.UTF8.GetBytes(true.ToString()));
                }
                catch
                {
                    m_objClient.Client.Send(Encoding.UTF8.GetBytes(false.ToString()));
                }
            }
        }

        /// <summary>
        /// Each present field is applied to the shared runtime configuration of PAYLinqSvc. The
        /// checks are independent, so one message may change several settings.
        /// </summary>
        internal void ProcessConfigurationRuntimeUpdateRequest(ProcessorRuntimeConfigurationUpdate configUpdate)
        {
            if (configUpdate.HasTipAmount)
            {
                PAYLinqSvc.m_RuntimeConfiguration.TipAmount = Convert.ToDecimal(configUpdate.TipAmount);
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.INFO, $"Runtime Configuration Update: Tip Amount set to {configUpdate.TipAmount}");
            }

            if (configUpdate.HasOfflineAuthorizationNumberUpdate)
            {
                PAYLinqSvc.m_RuntimeConfiguration.OfflineAuthorizationNumber = configUpdate.OfflineAuthorizationNumber;
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.INFO, $"Runtime Configuration Update: Offline Authorization Code updated");
            }

            if (configUpdate.HasManualEntryModeForRegisterIdUpdate)
            {
                // The per-register manual entry setting is only logged; no value is stored.
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.INFO, $"Runtime Configuration Update: Manual Card Entry for Register set to {configUpdate.ManualCardEntryModeForRegisterId}");
            }

            if (configUpdate.HasUseManualCardEntryModeUpdate)
            {
                PAYLinqSvc.m_RuntimeConfiguration.ForceManualCardEntry = configUpdate.UseManualCardEntryMode;
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.INFO, $"Runtime Configuration Update: Use Manual Card Entry set to {PAYLinqSvc.m_RuntimeConfiguration.ForceManualCardEntry.ToString()}");
                // Turning forced manual entry on starts the reset timer. ProcessMessage also
                // clears the flag after each credit/debit request of type 00.
                if (PAYLinqSvc.m_RuntimeConfiguration.ForceManualCardEntry)
                {
                    PAYLinqSvc.m_ManualCardEntryResetTimer.Start();
                }
            }

            if (configUpdate.HasUseOfflineUpdate)
            {
                PAYLinqSvc.m_RuntimeConfiguration.IsOffline = configUpdate.UseOfflineMode;
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.INFO, $"Runtime Configuration Update: Is Online set to {PAYLinqSvc.m_RuntimeConfiguration.IsOffline.ToString()}");
            }

            if (configUpdate.HasRefundAuthCode)
            {
                PAYLinqSvc.m_RuntimeConfiguration.RefundAuthorizationNumber = configUpdate.RefundAuthorizationCode;
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.INFO, $"Runtime Configuration Update: Refund Authorization Code set to {PAYLinqSvc.m_RuntimeConfiguration.RefundAuthorizationNumber}");
            }
        }

        /// <summary>
        /// Applies a configuration update action. Both pairing-code actions find the terminal from
        /// the IP in the message, and the clear action nulls the code on every terminal. No reply
        /// is sent, and exceptions are swallowed.
        /// </summary>
        internal void ProcessConfigurationUpdate(string data)
        {
            try
            {
                ZenbeVia.RenvoliaConfigurationUpdate configUpdate = new ZenbeVia.RenvoliaConfigurationUpdate();
                configUpdate.XML = data;
                string terminalId, locationId;
                string qry;
                switch (configUpdate.Action)
                {
                    case ZenbeVia.RenvoliaConfigurationUpdate.ACTION.TerminalPairingCodeUpdate:
                        GetTerminalIDAndLocationIdByIPAddress(out terminalId, out locationId, configUpdate.TerminalIpAddress);
                        // Inserts a key row with zero counters, empty keys and the pairing code
                        // when the terminal has none; otherwise only AuthKey is updated.
                        qry = $"IF ((select count(*) FROM tblTerminalKey WHERE terminal_id='{terminalId}') = 0) BEGIN INSERT INTO tblTerminalKey([terminal_id],[trans_counter],[key_1],[key_2],[count_inc],[AuthKey]) VALUES('{terminalId}',0,'','',0,'{SqlEscape(configUpdate.TerminalPairingCode)}') END ELSE BEGIN " +
                            $" UPDATE tblTerminalKey SET [AuthKey]='{SqlEscape(configUpdate.TerminalPairingCode)}' WHERE terminal_id='{terminalId}' END ";
                        DBServer.ExecuteNonQuery(qry);
                        break;
                    case ZenbeVia.RenvoliaConfigurationUpdate.ACTION.UpdatePairingCode:
                        GetTerminalIDAndLocationIdByIPAddress(out terminalId, out locationId, configUpdate.TerminalIpAddress);
                        // An empty code becomes the SQL NULL keyword and any other code a quoted
                        // escaped literal, so the same interpolation below writes either one.
                        if (configUpdate.TerminalPairingCode == string.Empty)
                        {
                            configUpdate.TerminalPairingCode = "null";
                        }
                        else
                        {
                            configUpdate.TerminalPairingCode = "'" + SqlEscape(configUpdate.TerminalPairingCode) + "'";
                        }
                        qry = $"IF ((select count(*) FROM tblTerminal WHERE terminal_id='{terminalId}') = 1) BEGIN " +
                            $" UPDATE tblTerminal SET [TerminalPairingCode]={configUpdate.TerminalPairingCode} WHERE terminal_id='{terminalId}' END ";
                        DBServer.ExecuteNonQuery(qry);
                        break;
                    case ZenbeVia.RenvoliaConfigurationUpdate.ACTION.ClearPairingCodes:
                        qry = $"UPDATE tblTerminal SET [TerminalPairingCode] = NULL";
                        DBServer.ExecuteNonQuery(qry);
                        break;
                    default:
                        break;
                }
            }
            catch { }
        }

        /// <summary>
        /// Runs one transaction message from parse to reply. RequestLogWithResponse defers saving
        /// the request row until a successful response is saved, and isTablePayTransaction is
        /// stored on the row. It returns true only when the final code is NORMAL or SPLIT_TENDER
        /// and nothing threw. Apart from the PTT echo, every path ends by serializing m_Response
        /// and calling SendData.
        /// </summary>
        internal bool ProcessMessage(string Msg, bool RequestLogWithResponse = false, bool isTablePayTransaction = false)
        {
            bool bSuccessful = true;
            string strAuxProcess = string.Empty;
            bool save_failed = false;
            string Trans_no;
            bool _noTransLogging;

            try
            {
                // Must run first, because every later step indexes row 0 of both tables.
                InitDBLog();

                _noTransLogging = false;
                // NO_TRANS_LOGGING is false when the tag is absent or not a boolean.
                bool.TryParse(MsgTool.GetXMLTagValue(Msg, "NO_TRANS_LOGGING", ""), out _noTransLogging);

                Logger.WriteDebugLog("msg: " + Msg);

                PayLTool.PayLLogger.WriteCommMsg("BeldeTra.TcpClientReq.ProcessMessage : " + Msg,
                                GlobalParams.PAYLSetup.LogPtree,
                                1);

                //validate request msg and sets response default to invalid
                if (!ParseRequestMsg(Msg, _noTransLogging))
                {

                    // A PTT-framed message that fails parsing is echoed back unchanged and no
                    // TRANS response is sent.
                    if ((Msg.IndexOf(MSG_PTTREQ_END_INDICATOR) > 0) && (Msg.IndexOf(MSG_PTTREQ_START_INDICATOR) >= 0))
                    {
                        m_objClient.Client.Send(Encoding.ASCII.GetBytes(Msg)); //pass msg as is
                        return false;
                    }

                    //assign unknown system failure for invalids
                    if (m_Response[0].resp_code == ((int)RESP_CODE.SYS_ERROR).ToString())
                        m_Response[0].resp_code = ((int)RESP_CODE.INVALID).ToString();

                    bSuccessful = false;
                }
                else
                {
                    /* v4.25.0 */
                    //convert amount to absolute value.  some csr change amounts to negatives
                    if (!m_Request[0].IsamountNull() && m_Request[0].amount < 0)
                    {
                        try
                        {
                            m_Request[0].amount = Math.Abs(m_Request[0].amount);
                        }
                        catch (Exception ex)
                        {
                            Logger.WriteErrorLog("TCPClientReq.ProcessMessage Exception converting Negative amount: " + ex.ToString());
                        }

                    }

                    //v5.22.0
                    if (m_Request[0].isQueued)
                    {
                        if (m_Request[0].request_type == "10" && (string.IsNullOrEmpty(m_Request[0].location) || string.IsNullOrEmpty(m_Request[0].register)))
                        {
                            m_Response[0].resp_code = ((int)RESP_CODE.SYS_ERROR).ToString();
                            m_Response[0].resp_msg = "Locationa and register are required fields for queued gift cards. Please check you ini file.";
                            bSuccessful = false;
                            goto send_to_processing;
                        }
                        else if (m_Request[0].provider == "PTREE" && m_Request[0].action_type == "00")
                        {
                            // The first two digits of the card number choose the rule. For "00",
                            // the request is rejected when a queued purchase holds cards with
                            // another prefix. For "12" or "13", it is rejected when any purchase
                            // is queued. "10" and "11" are always rejected. Other prefixes pass.
                            switch (m_Request[0].card_no.Substring(0, 2))
                            {
                                case "00":
                                    if (TransactionQueueController.HasQueuedGiftCardPurchase(m_Request[0].location, m_Request[0].register))
                                    {
                                        //Check for queued redemption gift cards
                                        if (TransactionQueueController.GetQueuedGiftCardPurchases(m_Request[0].location, m_Request[0].register).GiftCards.Where(x => !x.CardNumber.StartsWith("00")).ToList().Count > 0)
                                        {
                                            m_Response[0].resp_code = ((int)RESP_CODE.SYS_ERROR).ToString();
                                            m_Response[0].resp_msg = "Gift Card entered cannot be used with currently queued transaction(s)";
                                            bSuccessful = false;
                                            goto send_to_processing;
                                        }
                                        else
                                            break;
                                    }
                                    else
                                        break;
                                case "12":
                                case "13":
                                    if (!TransactionQueueController.HasQueuedGiftCardPurchase(m_Request[0].location, m_Request[0].register))
                                    {
                                        break;
                                    }
                                    else
                                    {
                                        m_Response[0].resp_code = ((int)RESP_CODE.SYS_ERROR).ToString();
                                        m_Response[0].resp_msg = "Another transaction is currently queued";
                                        bSuccessful = false;
                                        goto send_to_processing;
                                    }
                                case "10":
                                case "11":
                                    m_Response[0].resp_code = ((int)RESP_CODE.SYS_ERROR).ToString();
                                    m_Response[0].resp_msg = "Preloaded Gift Cards cannot be activated at POS";
                                    bSuccessful = false;
                                    goto send_to_processing;
                            }
                        }

                        QueuedTransaction qt = new QueuedTransaction();
                        qt.ActionType = m_Request[0].action_type;
                        if (!m_Request[0].IsamountNull())
                        {
                            qt.Amount = m_Request[0].amount;
                        }

                        qt.CardNumber = m_Request[0].card_no;
                        // Location and register are stored upper-cased, and the queue keys entries
                        // by those values.
                        qt.LocationId = m_Request[0].location.ToUpper();
                        qt.RegisterId = m_Request[0].register.ToUpper();
                        qt.RequestType = m_Request[0].request_type;

                        //remove queued element from XML
                        XmlDocument xmlMsg = new XmlDocument();
                        xmlMsg.InnerXml = Msg;
                        // ChildNodes[0] is the root element. Removing ISQUEUED means that the
                        // stored XML, when replayed, runs as a normal request instead of being
                        // queued again.
                        if (xmlMsg.ChildNodes[0]["ISQUEUED"] != null)
                        {
                            xmlMsg.ChildNodes[0].RemoveChild(xmlMsg.ChildNodes[0]["ISQUEUED"]);
                        }

                        qt.TransactionXml = xmlMsg.InnerXml;

                        try
                        {
                            TransactionQueueController.AddTransaction(qt);

                            m_Response[0].resp_code = ((int)RESP_CODE.NORMAL).ToString();
                            m_Response[0].resp_msg = "Transaction has been queued";

                            bSuccessful = true;
                        }
                        catch (Exception ex)
                        {
                            m_Response[0].resp_code = ((int)RESP_CODE.SYS_ERROR).ToString();
                            m_Response[0].resp_msg = ex.Message;

                            bSuccessful = false;
                        }

                        goto send_to_processing;
                    }
                    else if (m_Request[0].request_type == "98" && m_Request[0].action_type == "76")
                    {
                        Logger.WriteDebugLog($"TCPClientReq.ProcessMessage: Query pending gift card purchase for location {m_Request[0].location}, register {m_Request[0].register}");
                        if (TransactionQueueController.HasQueuedGiftCardPurchase(m_Request[0].location, m_Request[0].register))
                        {
                            m_Response[0].resp_code = ((int)RESP_CODE.NORMAL).ToString();
                            m_Response[0].resp_msg = TransactionQueueController.GetQueuedGiftCardPurchases(m_Request[0].location, m_Request[0].register).Xml;
                        }
                        else
                        {
                            m_Response[0].resp_code = ((int)RESP_CODE.NORMAL).ToString();
                            m_Response[0].resp_msg = new GiftCardPurchase() { Register = m_Request[0].register }.Xml;
                        }

                        bSuccessful = true;
                    }
                    else if (m_Request[0].request_type == "98" && m_Request[0].action_type == "75")
                    {
                        Logger.WriteDebugLog($"TCPClientReq.ProcessMessage: Query pending gift card redemption for location {m_Request[0].location}, register {m_Request[0].register}");
                        if (TransactionQueueController.HasQueuedGiftCardRedemption(m_Request[0].location, m_Request[0].register))
                        {
                            m_Response[0].resp_code = ((int)RESP_CODE.NORMAL).ToString();
                            m_Response[0].resp_msg = TransactionQueueController.GetQueuedGiftCardRedemption(m_Request[0].location, m_Request[0].register).Xml;
                        }
                        else
                        {
                            m_Response[0].resp_code = ((int)RESP_CODE.NORMAL).ToString();
                            m_Response[0].resp_msg = new GiftCard().Xml;
                        }

                        bSuccessful = true;
                    }
                    else if (m_Request[0].request_type == "98" && m_Request[0].action_type == "77")
                    {
                        // Actions 77 and 72 both remove every queued transaction for the location
                        // and register.
                        Logger.WriteDebugLog($"TCPClientReq.ProcessMessage: Removing Queued Gift Card Redemption transactions for location {m_Request[0].location}, register {m_Request[0].register}");

                        TransactionQueueController.RemoveAllQueuedTransactions(m_Request[0].location, m_Request[0].register);

                        m_Response[0].resp_code = ((int)RESP_CODE.NORMAL).ToString();
                        m_Response[0].resp_msg = "Pending Gift Card Redemption(s) cancelled";

                        bSuccessful = true;
                    }
                    else if (m_Request[0].request_type == "98" && m_Request[0].action_type == "72")
                    {
                        Logger.WriteDebugLog($"TCPClientReq.ProcessMessage: Removing Queued Gift Card transactions for location {m_Request[0].location}, register {m_Request[0].register}");

                        TransactionQueueController.RemoveAllQueuedTransactions(m_Request[0].location, m_Request[0].register);

                        m_Response[0].resp_code = ((int)RESP_CODE.NORMAL).ToString();
                        m_Response[0].resp_msg = "Pending Gift Card Transaction(s) cancelled";

                        bSuccessful = true;
                    }
                    else if (m_Request[0].request_type == "98" && m_Request[0].action_type == "74")
                    {
                        Logger.WriteDebugLog($"TCPClientReq.ProcessMessage: Modify queued gift card purchase for location {m_Request[0].location}, register {m_Request[0].register}");

                        if (!TransactionQueueController.HasQueuedGiftCardPurchase(m_Request[0].location, m_Request[0].register))
                        {
                            m_Response[0].resp_code = ((int)RESP_CODE.NORMAL).ToString();
                            m_Response[0].resp_msg = $"No pending Gift Card purchases for Location {m_Request[0].location}, Register {m_Request[0].register}";
                        }
                        else
                        {
                            // Finds the queued purchase entry (10/00) for this card. Both the
                            // entry's Amount and the AMOUNT element of its stored XML are updated,
                            // so a replay uses the new amount. Every outcome answers with code
                            // NORMAL.
                            QueuedTransaction qt = TransactionQueueController.GetQueuedTransactions(m_Request[0].location, m_Request[0].register, "10", "00").FirstOrDefault(x => x.CardNumber.Equals(m_Request[0].card_no));
                            if (qt == null)
                            {
                                m_Response[0].resp_code = ((int)RESP_CODE.NORMAL).ToString();
                                m_Response[0].resp_msg = $"Gift Card {m_Request[0].card_no} is not attached to the pending Gift Card purchase for Location {m_Request[0].location}, Register {m_Request[0].register}";
                            }
                            else
                            {
                                qt.Amount = m_Request[0].amount;

                                XmlDocument doc = new XmlDocument();
                                doc.InnerXml = qt.TransactionXml;
                                doc.ChildNodes[0]["AMOUNT"].InnerXml = qt.Amount.ToString();

                                qt.TransactionXml = doc.InnerXml;

                                m_Response[0].resp_code = ((int)RESP_CODE.NORMAL).ToString();
                                m_Response[0].resp_msg = $"Gift Card {m_Request[0].card_no} updated for Location {m_Request[0].location}, Register {m_Request[0].register}";
                            }
                        }

                        bSuccessful = true;
                    }
                    else if (m_Request[0].request_type == "98" && m_Request[0].action_type == "73")
                    {
                        Logger.WriteDebugLog($"TCPClientReq.ProcessMessage: Remove queued gift card purchase for location {m_Request[0].location}, register {m_Request[0].register}");

                        //Check if this is a pending purchase
                        GiftCard gc = TransactionQueueController.GetQueuedGiftCardPurchases(m_Request[0].location, m_Request[0].register).GiftCards.FirstOrDefault(x => x.CardNumber == m_Request[0].card_no);
                        if (gc != null)
                        {
                            //Ok, we are removing an pending, unapplied gift card purchase!
                            QueuedTransaction qt = new QueuedTransaction();
                            qt.Amount = m_Request[0].amount;
                            qt.CardNumber = m_Request[0].card_no;
                            qt.LocationId = m_Request[0].location;
                            qt.RegisterId = m_Request[0].register;
                            qt.RequestType = "10";

                            TransactionQueueController.RemoveTransaction(qt);
                        }
                        else
                        {
                            //Ok what's left is if this is a one-to-many tender, removing a card from a pending/applied redemption card!
                            QueuedTransaction qt = TransactionQueueController.GetQueuedTransactionByCardNumber(m_Request[0].location, m_Request[0].register, m_Request[0].card_no);
                            if (qt != null)
                            {
                                TransactionQueueController.RemoveTransaction(qt);
                            }
                            qt = null;
                        }

                        m_Response[0].resp_code = ((int)RESP_CODE.NORMAL).ToString();
                        m_Response[0].resp_msg = $"Gift Card removed from queue";

                        bSuccessful = true;
                    }
                    else if (m_Request[0].request_type == "98" && m_Request[0].action_type == "85") //parse card from track data
                    {
                        // Strips sentinels from swiped track data before use. For example,
                        // "%ABC?;1234=5678?" becomes "1234", "%1234?" becomes "1234", and "?1234"
                        // becomes "1234".
                        string trackCopy = m_Request[0].dataToParse;
                        string giftProvider = string.Empty;

                        if (trackCopy.StartsWith("%"))
                        {
                            if (trackCopy.Contains("?;"))
                            {
                                trackCopy = trackCopy.Substring(trackCopy.IndexOf("?;") + 2);
                                if (trackCopy.Contains("="))
                                    trackCopy = trackCopy.Substring(0, trackCopy.IndexOf("="));
                            }
                            else if (trackCopy.EndsWith("?"))
                            {
                                trackCopy = trackCopy.Substring(1, trackCopy.Length - 2);
                            }
                        }
                        else if (trackCopy.StartsWith("?"))
                        {
                            trackCopy = trackCopy.Substring(1);
                        }

                        // Looks up the gift provider name over HTTP, waiting up to one minute
                        // through .Result. A non-success status leaves the name empty, so the
                        // provider-specific parse is skipped.
                        using (HttpClient client = new HttpClient())
                        {
                            client.DefaultRequestHeaders.Add("X-AUTH-RENVOLIA-CLIENTID", GlobalParams.PAYLSetup.RenvoliaClientID);
                            client.DefaultRequestHeaders.Add("X-AUTH-RENVOLIA-API", TCPClientReq.SERVICES_RENVOLIA_API_KEY);
                            client.Timeout = TimeSpan.FromMinutes(1);

                            using (HttpResponseMessage response = client.GetAsync("https://services.vendor.example/api/config/" + GlobalParams.PAYLSetup.RenvoliaClientID + "/giftcardprovider").Result)
                            {
                                if (response.IsSuccessStatusCode)
                                {
                                    giftProvider = response.Content.ReadAsStringAsync().Result;
                                }
                            }
                        }

                        // For the provider named here, the track goes through the
                        // provider-specific parser at the end of this class.
                        if (giftProvider.ToUpper().Trim() == "FISERV")
                        {
                            trackCopy = ParseFiservGiftCardTrack(trackCopy);
                        }

                        // At most 40 characters are accepted as the card number; longer text fails
                        // with code 102.
                        if (trackCopy.Length <= 40)
                        {
                            m_Response[0].card_no = trackCopy;
                            m_Response[0].resp_code = ((int)RESP_CODE.NORMAL).ToString();
                            m_Response[0].resp_msg = "SUCCESS";
                            bSuccessful = true;
                        }
                        else
                        {
                            m_Response[0].resp_code = "102";
                            m_Response[0].resp_msg = "Could not parse card data";
                            bSuccessful = false;
                            goto send_to_processing;
                        }
                    }
                    //v4.00
                    else
                    {
                        //overwrite pay_trans_id if it is a 57 transaction
                        if (m_Request[0].request_type == "00" && m_Request[0].action_type == "57")
                        {
                            dtsRequestRespone.tblResponseDataTable dtLast = new dtsRequestRespone.tblResponseDataTable();
                            BeldeTra.dtsRequestResponeTableAdapters.tblResponseTableAdapter daLast = null;
                            using (SqlConnection oCnn = DBServer.DBCnn)
                            {
                                daLast = new BeldeTra.dtsRequestResponeTableAdapters.tblResponseTableAdapter();
                                daLast.Connection = oCnn;
                                dtLast = daLast.GetLastTransactionByLocationRegister(m_Request[0].location, m_Request[0].register);
                                if (dtLast.Rows.Count == 0)
                                {
                                    m_Response[0].resp_code = ((int)RESP_CODE.NA).ToString();
                                    m_Response[0].resp_msg = $"No previous transaction for Location {m_Request[0].location} Register {m_Request[0].register}";
                                    goto send_to_processing;
                                }
                                else
                                {
                                    m_Response[0].resp_code = ((int)RESP_CODE.NORMAL).ToString();
                                    //overwrite original request trans id in response
                                    if (!dtLast[0].IsaccountNull())
                                    {
                                        m_Response[0].account = dtLast[0].account;
                                    }

                                    if (!dtLast[0].Isaction_typeNull())
                                    {
                                        m_Response[0].action_type = dtLast[0].action_type;
                                    }

                                    if (!dtLast[0].Isamt_currency_codeNull())
                                    {
                                        m_Response[0].amt_currency_code = dtLast[0].amt_currency_code;
                                    }

                                    if (!dtLast[0].Isbatch_noNull())
                                    {
                                        m_Response[0].batch_no = dtLast[0].batch_no;
                                    }

                                    if (!dtLast[0].Iscard_codeNull())
                                    {
                                        m_Response[0].card_code = dtLast[0].card_code;
                                    }

                                    if (!dtLast[0].Iscard_entry_modeNull())
                                    {
                                        m_Response[0].card_entry_mode = dtLast[0].card_entry_mode;
                                    }

                                    if (!dtLast[0].Iscard_exp_dtNull())
                                    {
                                        m_Response[0].card_exp_dt = dtLast[0].card_exp_dt;
                                    }

                                    if (!dtLast[0].Iscard_noNull())
                                    {
                                        m_Response[0].card_no = dtLast[0].card_no;
                                    }

                                    if (!dtLast[0].Iscard_typeNull())
                                    {
                                        m_Response[0].card_type = dtLast[0].card_type;
                                    }

                                    if (!dtLast[0].IscashierNull())
                                    {
                                        m_Response[0].cashier = dtLast[0].cashier;
                                    }

                                    if (!dtLast[0].Iscust_card_descNull())
                                    {
                                        m_Response[0].cust_card_desc = dtLast[0].cust_card_desc;
                                    }

                                    if (!dtLast[0].Iscust_endorseNull())
                                    {
                                        m_Response[0].cust_endorse = dtLast[0].cust_endorse;
                                    }

                                    if (!dtLast[0].Iscust_langNull())
                                    {
                                        m_Response[0].cust_lang = dtLast[0].cust_lang;
                                    }

                                    if (!dtLast[0].Iscust_nameNull())
                                    {
                                        m_Response[0].cust_name = dtLast[0].cust_name;
                                    }

                                    if (!dtLast[0].Iscvm_resultNull())
                                    {
                                        m_Response[0].cvm_result = dtLast[0].cvm_result;
                                    }

                                    if (!dtLast[0].Ishost_response_codeNull())
                                    {
                                        m_Response[0].host_response_code = dtLast[0].host_response_code;
                                    }

                                    if (!dtLast[0].Ishost_response_textNull())
                                    {
                                        m_Response[0].host_response_text = dtLast[0].host_response_text;
                                    }

                                    if (!dtLast[0].IsHostCardEntryCodeNull())
                                    {
                                        m_Response[0].HostCardEntryCode = dtLast[0].HostCardEntryCode;
                                    }

                                    if (!dtLast[0].IsHostCardTypeNull())
                                    {
                                        m_Response[0].HostCardType = dtLast[0].HostCardType;
                                    }

                                    if (!dtLast[0].Isinvoice_noNull())
                                    {
                                        m_Response[0].invoice_no = dtLast[0].invoice_no;
                                    }

                                    // Location, payl_trans_id, time, register, request_type,
                                    // resp_code and trans_no are copied without a null check.
                                    m_Response[0].location = dtLast[0].location;

                                    if (!dtLast[0].IsmerchantIdNull())
                                    {
                                        m_Response[0].merchantId = dtLast[0].merchantId;
                                    }

                                    m_Response[0].payl_trans_id = dtLast[0].payl_trans_id;
                                    m_Response[0].payl_trn_time = dtLast[0].payl_trn_time;

                                    if (!dtLast[0].Isprocessed_amtNull())
                                    {
                                        m_Response[0].processed_amt = dtLast[0].processed_amt;
                                    }

                                    if (!dtLast[0].Isprovider_trans_idNull())
                                    {
                                        m_Response[0].provider_trans_id = dtLast[0].provider_trans_id;
                                    }

                                    if (!dtLast[0].Isrecpt_customerNull())
                                    {
                                        m_Response[0].recpt_customer = dtLast[0].recpt_customer;
                                    }

                                    if (!dtLast[0].Isrecpt_merchantNull())
                                    {
                                        m_Response[0].recpt_merchant = dtLast[0].recpt_merchant;
                                    }

                                    m_Response[0].register = dtLast[0].register;

                                    if (!dtLast[0].Isreq_trans_idNull())
                                    {
                                        m_Response[0].req_trans_id = dtLast[0].req_trans_id;
                                    }

                                    m_Response[0].request_type = dtLast[0].request_type;
                                    m_Response[0].resp_code = dtLast[0].resp_code;

                                    if (!dtLast[0].Isresp_msgNull())
                                    {
                                        m_Response[0].resp_msg = dtLast[0].resp_msg;
                                    }

                                    if (!dtLast[0].IssequenceNumberNull())
                                    {
                                        m_Response[0].sequenceNumber = dtLast[0].sequenceNumber;
                                    }

                                    if (!dtLast[0].Isstatus_dtNull())
                                    {
                                        m_Response[0].status_dt = dtLast[0].status_dt;
                                    }

                                    if (!dtLast[0].IssurchargeNull())
                                    {
                                        m_Response[0].surcharge = dtLast[0].surcharge;
                                    }

                                    if (!dtLast[0].Istable_noNull())
                                    {
                                        m_Response[0].table_no = dtLast[0].table_no;
                                    }

                                    if (!dtLast[0].Isterminal_idNull())
                                    {
                                        m_Response[0].terminal_id = dtLast[0].terminal_id;
                                    }

                                    if (!dtLast[0].Isterminal_noNull())
                                    {
                                        m_Response[0].terminal_no = dtLast[0].terminal_no;
                                    }

                                    if (!dtLast[0].Istip_amtNull())
                                    {
                                        m_Response[0].tip_amt = dtLast[0].tip_amt;
                                    }

                                    if (!dtLast[0].Istrans_codeNull())
                                    {
                                        m_Response[0].trans_code = dtLast[0].trans_code;
                                    }

                                    if (!dtLast[0].Istrans_dateNull())
                                    {
                                        m_Response[0].trans_date = dtLast[0].trans_date;
                                    }

                                    m_Response[0].trans_no = dtLast[0].trans_no;

                                    if (!dtLast[0].Istrans_statusNull())
                                    {
                                        m_Response[0].trans_status = dtLast[0].trans_status;
                                    }

                                    if (!dtLast[0].Istrans_timeNull())
                                    {
                                        m_Response[0].trans_time = dtLast[0].trans_time;
                                    }

                                    if (!dtLast[0].IstransactionReferenceNumberNull())
                                    {
                                        m_Response[0].transactionReferenceNumber = dtLast[0].transactionReferenceNumber;
                                    }

                                    if (!dtLast[0].IsdonationNull())
                                    {
                                        m_Response[0].donation = dtLast[0].donation;
                                    }

                                    if (!dtLast[0].IsCurrencycodeNull())
                                    {
                                        m_Response[0].Currencycode = dtLast[0].Currencycode;
                                    }
                                }
                            }
                        }

                        // Provider by request type, now also covering request types 15–17, which
                        // use the default credit/debit provider.
                        if (m_Request[0].request_type == "30")
                        {
                            m_Request[0].provider = GlobalParams.TABLEPAYSetup.Provider;
                        }
                        else if (m_Request[0].request_type == "00")
                        {
                            m_Request[0].provider = GlobalParams.DefaultCRDBProvider;
                        }
                        else if (m_Request[0].request_type == "15" ||
                                 m_Request[0].request_type == "16" ||
                                 m_Request[0].request_type == "17")
                        {
                            m_Request[0].provider = GlobalParams.DefaultCRDBProvider;
                        }

                        // Duplicate checking is skipped for actions 40, 61, 60, 23 and 04, and for
                        // every request when DuplicateCheck is off.
                        if (!(m_Request[0].action_type == "40" ||
                               m_Request[0].action_type == "61" ||
                               m_Request[0].action_type == "60" ||
                               m_Request[0].action_type == "23" ||
                               m_Request[0].action_type == "04"))
                        {
                            Logger.WriteDebugLog("check duplicate");
                            if (GlobalParams.PAYLSetup.DuplicateCheck)
                            {
                                if (IsDuplicateReq())
                                {
                                    m_Response[0].resp_code = ((int)RESP_CODE.DUP_ERROR).ToString();
                                    m_Response[0].resp_msg = "Duplicate request";
                                    bSuccessful = false;
                                    goto send_to_processing;
                                }
                                else
                                {
                                    Logger.WriteDebugLog("not duplicate");
                                }
                            }
                        }

                        if (m_Request[0].request_type == "00" && m_Request[0].action_type == "30") //void
                        {
                            // A void that carries only the original auth code gets its target ID
                            // from the response table through GetTransID.
                            if (string.IsNullOrEmpty(m_Request[0].trans_id_to_void) && !string.IsNullOrEmpty(m_Request[0].Orig_Auth_Code))
                            {
                                m_Request[0].trans_id_to_void = GetTransID(m_Request[0].Orig_Auth_Code);
                            }
                        }

                        // A fresh ID is created for each processed request; the response shares it
                        // and the register so that both rows link.
                        m_Request[0].payl_trans_id = PAYLinqTransID();
                        m_Response[0].payl_trans_id = m_Request[0].payl_trans_id;
                        m_Response[0].register = m_Request[0].register;

                        if (m_Request[0].action_type == "40")
                        {
                            ProcessTransAckRequest();
                        }
                        else
                        {
                            //assign transno internal
                            if (GlobalParams.RequireTransNo(m_Request[0].request_type, m_Request[0].action_type))
                            {
                                try
                                {
                                    //strip non numeric to get numeric
                                    Trans_no = Regex.Replace(m_Request[0].req_trans_id, "[^0-9]", "");

                                    if (Trans_no.Length > 9) //trans_no length 9
                                    {
                                        Trans_no = Trans_no.Substring(Trans_no.Length - 9);
                                    }
                                    else if (Trans_no.Length == 0)
                                    {
                                        // A req_trans_id with no digits becomes trans_no 0.
                                        Trans_no = "0";
                                    }

                                    m_Request[0].trans_no = Int32.Parse(Trans_no);
                                    m_Response[0].trans_no = m_Request[0].trans_no;
                                }
                                catch //can't parse
                                {
                                    m_Response[0].resp_code = ((int)RESP_CODE.INVALID_TRANSNO).ToString();
                                    bSuccessful = false;
                                    goto send_to_processing;
                                }
                            }

                            m_Request[0].isTablePayTransaction = isTablePayTransaction;

                            //posted payments
                            switch (m_Request[0].request_type)
                            {
                                case "00":
                                case "10":
                                case "20":
                                case "15":
                                case "16":
                                case "17":
                                    // In posting mode, payment types are matched to an already
                                    // stored transaction by ProcessPostingTrans instead of being
                                    // sent to a processor.
                                    if (GlobalParams.PAYLSetup.PostingMode)
                                    {
                                        ProcessPostingTrans();
                                        goto send_to_processing;
                                    }
                                    break;
                            }
                            //End Posting Payments

                            //check if previous trans has responses
                            if (GlobalParams.RequireTransNo(m_Request[0].request_type, m_Request[0].action_type))
                            {
                                // A queued gift refund (action 10) skips the
                                // unacknowledged-transaction check.
                                if ((m_Request[0].action_type == "10" && m_Request[0].isQueued))
                                {
                                    //do nothing, bypass next trans check
                                }
                                else if (!this.CanProceedToNextTrans())
                                {
                                    bSuccessful = false;
                                    goto send_to_processing;
                                }
                            }

                            //log request record here
                            if (!RequestLogWithResponse)
                            {
                                // The request row is saved now with a "System Failure" placeholder
                                // in the fail table unless saving is deferred. IsDuplicateReq
                                // finds that placeholder while the request is in flight.
                                if (!_noTransLogging && GlobalParams.LogToRequest(m_Request[0].request_type, m_Request[0].action_type, m_Request[0].location, m_Request[0].register))
                                {
                                    m_daReq.Update(m_Request);
                                    SaveFailResponseToDB(true); //initialize
                                }
                            }

                            if (m_oProcessor == null)
                            {
                                m_oProcessor = new ProcessorComm();
                            }
                            else
                            {
                                m_oProcessor.CancelProcComm = false;
                            }

                            //process and get response records
                            switch (m_Request[0].request_type)
                            {
                                case "00"://sale, refund, void, recall
                                    // A pending queued redemption for the register takes over an
                                    // incoming 00 request. Otherwise the request goes to the
                                    // credit/debit handler and forced manual entry is switched off
                                    // afterwards.
                                    if (TransactionQueueController.HasQueuedGiftCardRedemption(m_Request[0].location, m_Request[0].register))
                                    {
                                        ProcessQueuedGiftCardRedemption();
                                        goto send_to_processing;
                                    }
                                    else
                                    {
                                        ProcessRequest_CreditDebit();
                                        PAYLinqSvc.m_RuntimeConfiguration.ForceManualCardEntry = false;
                                    }

                                    break;
                                case "15":
                                case "16":
                                case "17":
                                    ProcessRequest_CreditDebit();
                                    break;
                                case "10":
                                    strAuxProcess = "GIFT";
                                    ProcessRequest_GiftCard();
                                    break;
                                case "25":
                                    // Request type 25 is handled as a gift request only for cards
                                    // starting with "29"; others fall to the default SYS_INVALID
                                    // branch.
                                    if (m_Request[0].card_no.StartsWith("29"))
                                    {
                                        strAuxProcess = "GIFT";
                                        ProcessRequest_GiftCard();
                                        break;
                                    }
                                    else goto default;
                                case "20":
                                    strAuxProcess = "LOYALTY";
                                    ProcessRequest_Loyalty();
                                    break;
                                case "99":
                                    ProcessRequest_Settings();
                                    break;
                                case "30":
                                    //posted and pull
                                    ProcessRequest_TablePayLegacy();
                                    break;
                                case "98":
                                    ProcessOtherRequest();
                                    break;
                                case "97":
                                    ProcessTerminalRequest();
                                    break;
                                default:
                                    m_Response[0].resp_code = ((int)RESP_CODE.SYS_INVALID).ToString();
                                    bSuccessful = false;
                                    goto send_to_processing;
                            }
                            //end process and get response records

                            if (m_Response[0].Isresp_msgNull() || String.IsNullOrEmpty(m_Response[0].resp_msg))
                            {
                                m_Response[0].resp_msg = Messaging.ResolveRespCodeToMsg(m_Response[0].resp_code);
                            }

                            if (!_noTransLogging && GlobalParams.LogToResponse(m_Request[0].request_type, m_Request[0].action_type, "", ""))
                            {
                                // The response row takes its identity fields from the request
                                // before it is saved.
                                m_Response[0].request_type = m_Request[0].request_type;
                                m_Response[0].action_type = m_Request[0].action_type;
                                m_Response[0].req_trans_id = m_Request[0].req_trans_id;
                                m_Response[0].location = m_Request[0].location;
                                m_Response[0].register = m_Request[0].register;
                                m_Response[0].cashier = m_Request[0].cashier;
                                m_Response[0].provider = m_Request[0].provider;

                                if (m_Response[0].resp_code == ((int)RESP_CODE.NORMAL).ToString())
                                {
                                    // The comparison is between texts. Amount 2000 with processed
                                    // "1500" is partial; "2000" against 2000 is not.
                                    m_Response[0].isPartialApproval = m_Response[0].processed_amt != Convert.ToString(m_Request[0].amount);
                                    // Applies to a partial approval when partial approvals are not
                                    // supported and the request is not a void. After a 3-second
                                    // wait the approval is voided, and the code becomes 114 with
                                    // the available funds in currency units; for example, 1500
                                    // shows as 15.00.
                                    if ((m_Request[0].action_type != "30") && (GlobalParams.PAYLSetup.SupportPartialApproval == false) && m_Response[0].isPartialApproval)
                                    {
                                        Thread.Sleep(3000); //wait a bit until processor is ready to accept the void

                                        if (this.AutoVoidPartialApproval())
                                        {
                                            m_Response[0].resp_code = "114";
                                            m_Response[0].resp_msg = string.Format("Partial payments not supported (available funds {0})", (Convert.ToDouble(m_Response[0].processed_amt) / 100).ToString("F2"));
                                        }
                                    }

                                    // A failed save is retried once after 15 ms; an exception from
                                    // the retry reaches the outer catch.
                                    try
                                    {
                                        m_daResp.Update(m_Response);
                                    }
                                    catch (Exception oExe)
                                    {
                                        save_failed = true;
                                        Logger.WriteLog(oExe);
                                        Thread.Sleep(15);
                                    }
                                    if (save_failed)
                                    {
                                        m_daResp.Update(m_Response);
                                    }

                                    if (RequestLogWithResponse)
                                    {
                                        m_daReq.Update(m_Request);
                                    }

                                    // Once the response is stored, the fail placeholder is no
                                    // longer needed.
                                    DeleteFailResponse();
                                }
                                else if (m_Response[0].resp_code == ((int)RESP_CODE.EMV_ERROR).ToString())
                                {
                                    // An EMV error is saved with acked set to EMV_CANCEL and the
                                    // requested amount as the processed amount.
                                    bSuccessful = false;
                                    m_Response[0].acked = Convert.ToInt32(TRANS_STATUS.EMV_CANCEL);
                                    m_Response[0].processed_amt = m_Request[0].amount.ToString();
                                    m_daResp.Update(m_Response);

                                    DeleteFailResponse();
                                }
                                else
                                {
                                    if (!RequestLogWithResponse)
                                    {
                                        // Any other failure replaces the placeholder with a final
                                        // fail row, unless saving was deferred.
                                        SaveFailResponseToDB(false);
                                    }
                                }
                                // Receipts are saved for every logged response, whatever its code.
                                this.SaveTransReceipt();
                            }
                            else if (m_Request[0].request_type == "98" && m_Request[0].action_type == "23")
                            {
                                // A trans-number post (98/23) is not logged as a response, but its
                                // fail placeholder is still removed.
                                DeleteFailResponse();
                            }
                        }
                    }
                }

            send_to_processing:

                if ((m_Response[0].resp_code != ((int)RESP_CODE.NORMAL).ToString() && m_Response[0].Isresp_msgNull()) || String.IsNullOrEmpty(m_Response[0].resp_msg))
                {
                    m_Response[0].resp_msg = Messaging.ResolveRespCodeToMsg(m_Response[0].resp_code);
                }

                // SPLIT_TENDER counts as success in the same way as NORMAL.
                if (m_Response[0].resp_code != ((int)RESP_CODE.NORMAL).ToString() && m_Response[0].resp_code != ((int)RESP_CODE.SPLIT_TENDER).ToString())
                {
                    bSuccessful = false;
                }

                //commit dbcr to auth_total
                if (strAuxProcess != string.Empty)
                {
                    // Gift and loyalty requests whose action ImmediateCommit marks for it are
                    // committed at once by an internal acknowledgement (action 40) that carries
                    // the new payl_trans_id.
                    if (GlobalParams.ImmediateCommit(strAuxProcess, m_Request[0].action_type))
                    {
                        TCPClientReq oTPCClientReq = new TCPClientReq();
                        oTPCClientReq.ProcessMessage("<TRANS><ACTION_TYPE>40</ACTION_TYPE><REQ_TRANS_ID>" + m_Response[0].payl_trans_id.ToString() + "</REQ_TRANS_ID></TRANS>");
                        oTPCClientReq.ResponseMsg();
                    }
                }

                // Suppressing both receipts blanks both texts; suppressing only the merchant
                // receipt blanks the merchant text.
                if (GlobalParams.PAYLSetup.SuppressReceipt_Both)
                {
                    m_Response[0].recpt_customer = String.Empty;
                    m_Response[0].recpt_merchant = String.Empty;
                }
                else if (GlobalParams.PAYLSetup.SuppressReceipt_Merchant)
                {
                    m_Response[0].recpt_merchant = String.Empty;
                }

                if (m_Response[0].resp_code == "0" && GlobalParams.PAYLSetup.ExcludeDonationFromPayment == true)
                {
                    // With CombinePayment on, the donation is taken out of the processed amount;
                    // for example, 2500 with a donation of 300 reports 2200. The donation field is
                    // reported as "0" in both cases.
                    if (!m_Response[0].IsdonationNull() && !string.IsNullOrWhiteSpace(m_Response[0].donation) && int.TryParse(m_Response[0].donation, out int donation))
                    {
                        if (GlobalParams.PAYLSetup.CombinePayment)
                        {
                            PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.TRACE, $"Combine surcharges enabled, removing donation {m_Response[0].donation}");
                            if (int.TryParse(m_Response[0].processed_amt, out int processed_amt))
                            {
                                m_Response[0].processed_amt = (processed_amt - donation).ToString();
                            }
                        }
                    }
                    m_Response[0].donation = "0";
                }

                string ResponseMessage = Messaging.SerializeResponseMsg(m_Response);
                // The CardCodePT element is appended after the serialized response, outside its
                // root element.
                if (ProcessorResponse != null && !string.IsNullOrWhiteSpace(ProcessorResponse.CardTypePT))
                {
                    ResponseMessage += $"<CardCodePT>{ProcessorResponse.CardTypePT}</CardCodePT>";
                }
                SendData(ResponseMessage);
            }
            catch (Exception ex)
            {
                // When an exception occurs, a fallback row is added if the response table is
                // empty; otherwise the first row's message becomes the exception message. The
                // reply is then sent as usual.
                bSuccessful = false;
                Logger.WriteLog(ex);
                if (m_Response.Count == 0) //serializing will throw an exception if m_Response is empty, hence the empty record
                {
                    dtsRequestRespone.tblResponseRow drNewResp = m_Response.NewtblResponseRow();
                    drNewResp.payl_trans_id = m_Request[0].payl_trans_id;
                    drNewResp.location = "Loc"; //temporary default
                    drNewResp.register = "1";//temporary default
                    drNewResp.trans_no = 0;
                    drNewResp.request_type = "-1";
                    drNewResp.payl_trn_time = DateTime.Now;
                    drNewResp.action_type = "NA";
                    drNewResp.resp_code = ((int)RESP_CODE.SYS_ERROR).ToString();
                    drNewResp.resp_msg = ex.Message;
                    drNewResp.card_entry_mode = "U";
                    drNewResp.acked = 0;
                    drNewResp.card_code = string.Empty;
                    drNewResp.provider = "NA";
                    drNewResp.sequenceNumber = m_Response[0].sequenceNumber;
                    drNewResp.transactionReferenceNumber = m_Response[0].transactionReferenceNumber;
                    drNewResp.isPartialApproval = false;
                    drNewResp.Demo = false;
                    drNewResp.status_dt = DateTime.Now;
                    drNewResp.cashBack = string.Empty;
                    drNewResp.postedToPos = false;
                    drNewResp.tid = string.Empty;
                    drNewResp.cvd_response = string.Empty;
                    m_Response.AddtblResponseRow(drNewResp);
                }
                else
                {
                    m_Response[0].resp_msg = ex.Message;
                }
                SendData(Messaging.SerializeResponseMsg(m_Response));
            }
            finally
            {
                // Stops processor communication and closes the connections of both adapters,
                // whatever the outcome.
                if (m_oProcessor != null)
                {
                    m_oProcessor.CancelProcComm = true;
                }

                if (m_daReq != null && m_daReq.Connection != null)
                {
                    m_daReq.Connection.Close();
                }

                if (m_daResp != null && m_daResp.Connection != null)
                {
                    m_daResp.Connection.Close();
                }
            }

            return bSuccessful;
        }

        /*
         * TaxiPay Integration
         *---------------------------------------------------------------------------------
         */
        internal void ProcessTaxiPayRequest(TaxiPayRequest request)
        {
            // Fills only the section for the first matching request flag, logs the result, and
            // sends the response XML raw on the socket.
            TaxiPayResponse response = new TaxiPayResponse();
            response.ClientId = GlobalParams.PAYLSetup.RenvoliaClientID;

            if(request.IsConfigurationUpdate)
            {
                response.ConfigurationUpdate = ProcessTaxiPayConfigurationUpdateRequest(request);
            }
            else if(request.IsDriverAuthentication)
            {
                response.DriverAuthentication = ProcessTaxiPayDriverAuthenticationResponse(request);
            }
            else if(request.IsTerminalRegistration)
            {
                response.TerminalRegistration = ProcessTaxiPayTerminalRegistrationRequest(request);
            }
            else if(request.IsTripValidation)
            {
                response.TripValidation = ProcessTaxiPayTripValidationRequest(request);
            }

            PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.TRACE, response.Xml);
            PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.TRACE, "Successful? " + response.Success.ToString() + (!response.Success ? " (" + response.ResultMessage + ")": string.Empty));
            m_objClient.Client.Send(Encoding.UTF8.GetBytes(response.Xml));
        }

        private void ProcessTerminalRequest()
        {
            // Sends action 53 to the terminal configured for terminal_no. The request goes through
            // the default platform's local port with a 10-second wait, carrying the terminal IP in
            // CompType and the port in SerialPort.
            if(m_Request[0].action_type == "53")
            {
                Action<string, string> Collect = new Action<string, string>((string terminalIp, string terminalPort) =>
                {
                    ProcessorRequestParamCrDB pRequest = new ProcessorRequestParamCrDB();
                    pRequest.Action = m_Request[0].action_type;
                    pRequest.TerminalId = m_Request[0].terminal_no;
                    pRequest.CompType = terminalIp; //IP Address
                    pRequest.SerialPort = terminalPort; //Port

                    m_oProcessor.SendRequest2(pRequest.SerializeRequest(), 10000);
                });

                BeldeTra.CrDbMsgProcess oCRDBMsgProc = null;
                oCRDBMsgProc = new BeldeTra.CrDbMsgProcess(null, null);
                oCRDBMsgProc.ProcessCom = m_oProcessor;

                // Without a default platform the method returns and the response keeps its code
                // from InitDBLog.
                if (!GlobalParams.Platforms.TryGetValue(GlobalParams.DefaultCRDBProvider, out RenvoliaPlatform platform))
                {
                    return;
                }

                // Requests go to the platform's port on this host, not straight to the terminal.
                m_oProcessor.HostIP = "127.0.0.1";
                m_oProcessor.HostPort = platform.PlatformPort;

                if (m_Request[0].action_type == "53")
                {
                    // GetIpPortForTerminalId leaves its entries null when no terminal IP is
                    // configured, and those nulls are passed on as they are.
                    string[] param = BeldeTra.TCPClientReq.GetIpPortForTerminalId(m_Request[0].terminal_no);
                    Collect(param[0], param[1]);
                }
                else
                {
                    foreach (string[] param in GetIpPortForAllTerminals())
                    {
                        Collect(param[0], param[1]);
                    }
                }
            }
        }

        /// <summary>
        /// A serial check and an IP check are the supported kinds; any other kind answers
        /// UNSUPPORTED and exceptions answer INTERNALERROR. The response is sent raw on the socket.
        /// </summary>
        internal void ProcessTerminalUtilityRequest(ca.renvolia.TerminalUtilityTransaction request)
        {
            ca.renvolia.TerminalUtilityTransaction response = ca.renvolia.TerminalUtilityTransaction.ResponseFromRequest(request);

            try
            {
                switch (request.TransType)
                {
                    default:
                        response.Result = ca.renvolia.TerminalUtilityTransaction.RESULTTYPES.UNSUPPORTED;
                        break;

                    case ca.renvolia.TerminalUtilityTransaction.TRANSTYPES.VERIFYTERMINALBYIP:
                        if (!string.IsNullOrWhiteSpace(GetTerminalIDByIPAddress(request.TerminalIp)))
                        {
                            response.Result = ca.renvolia.TerminalUtilityTransaction.RESULTTYPES.SUCCESS;
                        }
                        else
                        {
                            response.Result = ca.renvolia.TerminalUtilityTransaction.RESULTTYPES.FAIL;
                        }
                        break;

                    case ca.renvolia.TerminalUtilityTransaction.TRANSTYPES.VERIFYTERMINALBYSERIAL:
                        if (!string.IsNullOrWhiteSpace(GetTerminalIDBySerialNumber(request.TerminalSerialNumber)))
                        {
                            response.Result = ca.renvolia.TerminalUtilityTransaction.RESULTTYPES.SUCCESS;
                        }
                        else
                        {
                            response.Result = ca.renvolia.TerminalUtilityTransaction.RESULTTYPES.FAIL;
                        }
                        break;
                }
            }
            catch(Exception ex)
            {
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, ex);
                response.Result = ca.renvolia.TerminalUtilityTransaction.RESULTTYPES.INTERNALERROR;
                response.ResultMessage = "Internal Error";
            }

            PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.TRACE, response.XML);
            PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.TRACE, "Result:" + response.Result.ToString());
            m_objClient.Client.Send(Encoding.UTF8.GetBytes(response.XML));
        }

        /// <summary>
        /// Parameterized query for the plate and device serial. Only the first row is read: its
        /// integer integration type becomes the enum, and a non-zero sign-in flag means sign-in is
        /// required. No row means "Device not Configured".
        /// </summary>
        internal ConfigurationUpdateResponse ProcessTaxiPayConfigurationUpdateRequest(TaxiPayRequest request)
        {
            ConfigurationUpdateResponse response = new ConfigurationUpdateResponse();

            try
            {
                using (SqlConnection cnn = DBServer.DBCnn)
                {
                    cnn.Open();

                    using (SqlCommand cmd = new SqlCommand(__SQL_Statements.TAXIPAY_GETMOBILEAPPCONFIGURATION, cnn))
                    {
                        cmd.Parameters.AddWithValue("@plateId", request.ConfigurationUpdate.PlateId);
                        cmd.Parameters.AddWithValue("@serialNumber", request.TerminalSerialNumber);

                        using (SqlDataReader dr = cmd.ExecuteReader())
                        {
                            if (dr.HasRows)
                            {
                                dr.Read();

                                response.IntegrationType = (GlobalConstants.INTEGRATIONTYPES)((int)dr["integrationType"]);
                                response.DriverSignInRequired = Convert.ToBoolean((int)dr["driverSignInRequired"]);
                                response.Result = ConfigurationUpdateResponse.RESULTTYPES.SUCCESS;
                                response.ResultMessage = "Success";
                            }
                            else
                            {
                                response.Result = ConfigurationUpdateResponse.RESULTTYPES.FAIL;
                                response.ResultMessage = "Device not Configured";
                            }
                        }
                    }
                }
            }
            catch(Exception ex)
            {
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, ex);
                response.Result = ConfigurationUpdateResponse.RESULTTYPES.FAIL;
                response.ResultMessage = "Internal Error";
            }

            return response;
        }

        /// <summary>
        /// A matching driver number and PIN returns the name and number; no row means an invalid
        /// number or PIN.
        /// </summary>
        internal DriverAuthenticationResponse ProcessTaxiPayDriverAuthenticationResponse(TaxiPayRequest request)
        {
            DriverAuthenticationResponse response = new DriverAuthenticationResponse();

            try
            {
                using (SqlConnection cnn = DBServer.DBCnn)
                {
                    cnn.Open();

                    using (SqlCommand cmd = new SqlCommand(__SQL_Statements.TAXIPAY_AUTHENTICATEDRIVER, cnn))
                    {
                        cmd.Parameters.AddWithValue("@driverNumber", request.DriverAuthentication.DriverNumber);
                        cmd.Parameters.AddWithValue("@pin", request.DriverAuthentication.DriverPin);

                        using (SqlDataReader dr = cmd.ExecuteReader())
                        {
                            if (dr.HasRows)
                            {
                                dr.Read();

                                response.DriverName = (string)dr["name"];
                                response.DriverNumber = (string)dr["driverNumber"];
                                response.Result = DriverAuthenticationResponse.RESULTTYPES.SUCCESS;
                                response.ResultMessage = "Authentication Successful";
                            }
                            else
                            {
                                response.Result = DriverAuthenticationResponse.RESULTTYPES.FAIL;
                                response.ResultMessage = "Driver Number or PIN Invalid";
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, ex);
                response.Result = DriverAuthenticationResponse.RESULTTYPES.FAIL;
                response.ResultMessage = "Internal Error";
            }

            return response;
        }

        /// <summary>
        /// The activation code must map to a terminal. The mobile details are then stored, PlateId
        /// is taken from the terminal found by serial, and sign-in is required when that register's
        /// ext_TaxiPay text contains the flag after its first character (IndexOf greater than 0).
        /// </summary>
        internal TerminalRegistrationResponse ProcessTaxiPayTerminalRegistrationRequest(TaxiPayRequest request)
        {
            TerminalRegistrationResponse response = new TerminalRegistrationResponse();

            try
            {
                string terminalId = GetTerminalIDByActivationCode(request.TerminalRegistration.ActivationCode);

                if (!string.IsNullOrWhiteSpace(terminalId))
                {
                    using (SqlConnection cnn = DBServer.DBCnn) //Only need to update taxiPay values
                    {
                        cnn.Open();

                        using (SqlCommand cmd = new SqlCommand(__SQL_Statements.TAXIPAY_ACTIVATEMOBILEAPP, cnn))
                        {
                            cmd.Parameters.AddWithValue("@taxiPayActivationCode", request.TerminalRegistration.ActivationCode);
                            cmd.Parameters.AddWithValue("@simNumber", request.TerminalRegistration.IMEI);
                            cmd.Parameters.AddWithValue("@serialNumber", request.TerminalSerialNumber);
                            cmd.Parameters.AddWithValue("@terminalId", terminalId);
                            cmd.ExecuteNonQuery();
                            response.Result = TerminalRegistrationResponse.RESULTTYPES.SUCCESS;
                            response.ResultMessage = "Activation Success";
                            response.ClientId = GlobalParams.PAYLSetup.RenvoliaClientID;
                            response.PlateId = GetTerminalIDBySerialNumber(request.TerminalSerialNumber);
                            object signInRequired = DBServer.LookUpValue($"SELECT [ext_TaxiPay] FROM [tblRegister] WHERE [reg_code]='{SqlEscape(response.PlateId)}'");
                            response.DriverSignInRequired = signInRequired is string && ((string)signInRequired).IndexOf("SIGNINREQUIRED=TRUE", StringComparison.InvariantCultureIgnoreCase) > 0;
                        }
                    }
                }
                else
                {
                    response.Result = TerminalRegistrationResponse.RESULTTYPES.FAIL;
                    response.ResultMessage = "Invalid Activation Code";
                }
            }
            catch (Exception ex)
            {
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, ex);
                response.Result = TerminalRegistrationResponse.RESULTTYPES.FAIL;
                response.ResultMessage = "Internal Error";
            }

            return response;
        }

        /// <summary>
        /// A trip ID that already has at least one transaction answers FAIL_EXISTS. On an exception
        /// the result is SUCCESS with the message "Internal Error".
        /// </summary>
        internal TripValidationResponse ProcessTaxiPayTripValidationRequest(TaxiPayRequest request)
        {
            TripValidationResponse response = new TripValidationResponse();

            try
            {
                using (SqlConnection cnn = DBServer.DBCnn)
                {
                    cnn.Open();

                    using (SqlCommand cmd = new SqlCommand(__SQL_Statements.TRANSACTIONS_TAXIPAY_TRIPIDVALID, cnn))
                    {
                        cmd.Parameters.AddWithValue("@tripId", request.TripValidation.TripId);

                        if ((int)cmd.ExecuteScalar() > 0)
                        {
                            response.Result = TripValidationResponse.RESULTTYPES.FAIL_EXISTS;
                            response.ResultMessage = $"Trip Id {request.TripValidation.TripId} has been previously used";
                        }
                        else
                        {
                            response.Result = TripValidationResponse.RESULTTYPES.SUCCESS;
                            response.ResultMessage = "Trip Id Valid";
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, ex);
                response.Result = TripValidationResponse.RESULTTYPES.SUCCESS;
                response.ResultMessage = "Internal Error";
            }

            return response;
        }
        /*
         * End TaxiPay Integration
         *-------------------------------------------------------------------------------------
         */

        internal void ProcessTransactionUtilityRequestRequest(ca.renvolia.TransactionUtilityRequest request)
        {
            // Only the repost-to-POS action is handled; a success marks the response row as
            // posted, and a failure carries the reposting message back.
            if (request.ActionType != ca.renvolia.TransactionUtilityRequest.ACTIONTYPES.POSTTRANSTOPOS)
            {
                return;
            }

            string responseMessage = string.Empty;
            request.Success = TablePayProcessor.RepostTransaction(request.RenvoliaTransId, ref responseMessage);
            if (request.Success)
            {
                string sql = $"UPDATE [tblResponse] SET [postedToPos]=1 WHERE [payl_trans_id]='{SqlEscape(request.RenvoliaTransId)}'";
                DBServer.ExecuteNonQuery(sql);
            }
            else
            {
                request.ResponseMessage = responseMessage;
            }

            PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.TRACE, request.XML);
            PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.TRACE, "Result:" + request.Success.ToString());
            m_objClient.Client.Send(Encoding.UTF8.GetBytes(request.XML));
        }

        /// <summary>
        /// Returns an empty string when the response table has no rows.
        /// </summary>
        internal string ResponseMsg()
        {
            if (m_Response.Count > 0)
                return Messaging.SerializeResponseMsg(m_Response);
            else
                return "";
        }

        /// <summary>
        /// req_trans_id holds the payl_trans_id to acknowledge. Acked 0 becomes 1, and 1 answers
        /// success at once. A missing row or any other acked value sets code 14. When no
        /// unacknowledged transactions remain, posting mode is switched off.
        /// </summary>
        private void ProcessTransAckRequest()
        {
            dtsRequestRespone.tblResponseDataTable dtResponse = null;
            dtsRequestRespone.tblRequestDataTable dtRequest = null;

            try
            {
                using (SqlConnection oCnn = DBServer.DBCnn)
                {
                    oCnn.Open();

                    using (dtsRequestResponeTableAdapters.tblResponseTableAdapter daResponse = new dtsRequestResponeTableAdapters.tblResponseTableAdapter())
                    {
                        daResponse.Connection = oCnn;
                        dtResponse = daResponse.GetTransByPayLID(m_Request[0].req_trans_id);

                        if (dtResponse.Count == 0)
                        {
                            m_Response[0].resp_code = "14";
                        }
                        else if (dtResponse[0].acked != 0 && dtResponse[0].acked != 1)
                        {
                            m_Response[0].resp_code = "14";
                        }
                        else
                        {
                            //already acknowledged
                            if (dtResponse[0].acked == 1)
                            {
                                m_Response[0].resp_code = ((int)RESP_CODE.NORMAL).ToString();
                                m_Response[0].resp_msg = "SUCCESS";
                                return;
                            }

                            dtResponse[0].acked = 1;

                            // A gift transaction is committed with the gift processor before its
                            // ack is stored. The original request is rerun as action 40 with the
                            // provider trans ID as the target, and the row is saved only when that
                            // commit succeeds.
                            if (dtResponse[0].request_type == "10")
                            {
                                using (dtsRequestResponeTableAdapters.tblRequestTableAdapter daRequest = new dtsRequestResponeTableAdapters.tblRequestTableAdapter())
                                {
                                    daRequest.Connection = oCnn;
                                    dtRequest = daRequest.GetDataByTransID(dtResponse[0].payl_trans_id);
                                }

                                if (dtRequest.Count == 0)
                                {
                                    m_Response[0].resp_code = "14";
                                    return;
                                }

                                dtRequest[0].action_type = "40";
                                dtRequest[0].trans_id_to_void = dtResponse[0].provider_trans_id;

                                GiftLoyalMsgProcess oRespProc = new GiftLoyalMsgProcess(dtRequest, m_Response);
                                oRespProc.ProcessMsgRequest(dtResponse[0].provider, "GIFT");

                                if (m_Response[0].resp_code == ((int)RESP_CODE.NORMAL).ToString())
                                {
                                    daResponse.Update(dtResponse);
                                }
                            }
                            else
                            {
                                daResponse.Update(dtResponse);
                                m_Response[0].resp_code = ((int)RESP_CODE.NORMAL).ToString();
                                m_Response[0].resp_msg = "";
                            }
                        }

                        //leave posting mode once all transactions are acknowledged
                        if (m_Response[0].resp_code == ((int)RESP_CODE.NORMAL).ToString())
                        {
                            try
                            {
                                if ((int)m_daResp.GetUnackedTransCount() == 0)
                                {
                                    // Posting mode is switched off both in the settings table and
                                    // in the in-memory settings copy.
                                    DBServer.ExecuteNonQuery("UPDATE tblServicesExt SET s_value=0 WHERE s_name ='PL_POSTMODE'");
                                    PAYLinqSettings settings = GlobalParams.PAYLSetup;
                                    settings.PostingMode = false;
                                    GlobalParams.PAYLSetup = settings;
                                }
                            }
                            catch { }
                        }
                    }
                }
            }
            finally
            {
                if (dtResponse != null) dtResponse.Dispose();
                if (dtRequest != null) dtRequest.Dispose();
            }
        }

        /// <summary>
        /// Maps a processor response onto a TransactionResult and serializes it to JSON, leaving
        /// out default values. The result is posted from a new thread. A null response is logged
        /// and skipped. The register comes from the request row when present, otherwise from
        /// registerId.
        /// </summary>
        private void PostTransactionToDalnetoTrans(ProcessorResponseParam response, string registerId = "")
        {
            if (response == null)
            {
                PayLTool.PayLLogger.WriteCommMsg("Not posting response (no response provided)");
                return;
            }

            string jsonData = string.Empty;
            try
            {
                TransactionResult result = new TransactionResult() { Source = 1 };

                // A date and time that cannot be parsed fall back to the result's existing Date
                // value.
                if (DateTime.TryParse($"{response.TransDate} {response.TransTime}", out DateTime transDateTime))
                {
                    result.SetDate(transDateTime);
                }
                else
                {
                    result.SetDate(result.Date);
                }

                if (long.TryParse(response.ApprovedAmount, out long approvedAmount))
                {
                    result.AmountApproved = approvedAmount;
                }

                result.ApprovalCode = response.AuthCode;

                if (long.TryParse(response.CardBalance, out long balance))
                {
                    result.Balance = balance;
                }

                if (int.TryParse(response.BatchNo, out int batch))
                {
                    result.Batch = batch;
                }

                result.CardNumber = response.CardNumber;
                result.CardType = response.CardType;
                result.CashierId = response.Cashier;
                result.ClientId = GlobalParams.PAYLSetup.RenvoliaClientID;
                result.CustomerReceipt = response.TerminalReceipt;
                result.DeviceId = response.TerminalID;

                int donation = 0;
                if (int.TryParse(response.Donation, out donation))
                {
                    result.Donation = donation;
                }

                result.EmployeeId = response.EmployeeId;
                result.EmployeeName = response.EmployeeName;
                result.MerchantReceipt = response.MerchantReceipt;
                result.PosTransId = response.AuthCode;
                result.LocationId = GlobalParams.PAYLSetup.Loc;

                if (m_Request != null && m_Request.Rows.Count > 0)
                {
                    result.RegisterId = m_Request[0].register;
                }
                else if (!string.IsNullOrWhiteSpace(registerId))
                {
                    result.RegisterId = registerId;
                }

                if (int.TryParse(response.ResponseCode, out int responseCode))
                {
                    result.ResponseCode = responseCode;
                }

                result.ResponseMessage = response.Verbiage;

                // A numeric sequence goes into Sequence and any other text into SequenceAlternate.
                if (int.TryParse(response.SequenceNumber, out int sequence))
                {
                    result.Sequence = sequence;
                }
                else
                {
                    result.SequenceAlternate = response.SequenceNumber;
                }

                long surcharge = 0;
                if (long.TryParse(response.Surcharge, out surcharge))
                {
                    result.Surcharge = surcharge;
                }

                result.TerminalId = response.TerminalID;
                result.TerminalReferenceNumber = response.TermRefNo;

                long tip = 0;
                if (long.TryParse(response.Tip, out tip))
                {
                    result.Tip = tip;
                }

                long tipAmtCustomer = 0;
                if (long.TryParse(response.TipAmtCustomer, out tipAmtCustomer))
                {
                    result.TipAmtCustomer = tipAmtCustomer;
                }

                long tipAmtIncluded = 0;
                if (long.TryParse(response.TipAmtIncluded, out tipAmtIncluded))
                {
                    result.TipAmtIncluded = tipAmtIncluded;
                }

                result.Token = response.Token;
                result.DeviceProcessor = response.DeviceProcessor;
                result.DeviceType = response.DeviceType;
                result.Processor = response.Processor;
                if (string.IsNullOrWhiteSpace(result.Processor))
                {
                    result.Processor = response.DeviceProcessor;
                }
                result.MerchantId = response.MerchantID;

                // Unless payments are combined, the approved amount also includes tip, donation
                // and surcharge; for example, 2000 + 300 + 0 + 50 gives 2350.
                if (!GlobalParams.PAYLSetup.CombinePayment)
                {
                    result.AmountApproved += tip + donation + surcharge;
                }

                // With exactly one request row, the transaction type is the numeric action type.
                // Otherwise it is inferred: a void reference gives 30, a positive approved amount
                // gives 0, and anything else gives 10.
                if (m_Request != null && m_Request.Count == 1)
                {
                    if (long.TryParse(m_Request[0].action_type, out long transType))
                    {
                        result.TransType = transType;
                    }
                }
                else
                {
                    if (!string.IsNullOrWhiteSpace(response.VoidOrigAuthCode))
                    {
                        result.OrigAuthCode = response.VoidOrigAuthCode;
                        result.TransType = 30L;
                    }
                    else if (!string.IsNullOrWhiteSpace(response.VoidOrigRef))
                    {
                        result.OrigInvNumber = response.VoidOrigRef;
                        result.TransType = 30L;
                    }
                    else if (result.AmountApproved > 0L)
                    {
                        result.TransType = 0L;
                    }
                    else
                    {
                        result.TransType = 10L;
                    }
                }

                jsonData = JsonConvert.SerializeObject(result, Newtonsoft.Json.Formatting.None, new JsonSerializerSettings() { DefaultValueHandling = DefaultValueHandling.Ignore });
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.TRACE, $"Posting Transaction to Cloud => {jsonData}");

                // Up to six attempts are made as retries counts from 5 down to 0, with a
                // one-second pause before each retry. New Thread creates a foreground thread, so
                // the attempts can keep the process alive until they finish.
                new Thread(() =>
                {
                    int retries = 5;
                    bool posted = false;
                    while (!posted && retries >= 0)
                    {
                        if (retries < 5)
                        {
                            Thread.Sleep(1000);
                        }

                        try
                        {
                            using (HttpClient client = new HttpClient())
                            {
                                client.DefaultRequestHeaders.Add("X-AUTH-RENVOLIA-CLIENTID", GlobalParams.PAYLSetup.RenvoliaClientID);
                                client.DefaultRequestHeaders.Add("X-AUTH-RENVOLIA-API", RENVOLIA_API_KEY);
                                client.Timeout = TimeSpan.FromMinutes(1);

                                StringContent content = new StringContent(jsonData, Encoding.UTF8, "application/json");
                                using (HttpResponseMessage postResponse = client.PostAsync("https://posting.vendor.example/merchanttransactionpostingservice/transactionpostingservice/transaction", content).Result)
                                {
                                    if (!postResponse.IsSuccessStatusCode)
                                    {
                                        Logger.WriteErrorLog("Failed to post transaction result");
                                    }
                                    else
                                    {
                                        PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.TRACE, "Posting Transaction to Cloud succeeded");
                                        posted = true;
                                    }
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            Logger.WriteErrorLog($"Exception posting Transaction result => {ex.ToString()}");
                        }

                        retries--;
                    }
                }).Start();
            }
            catch (Exception ex)
            {
                Logger.WriteErrorLog(string.Format("Exception starting Transaction posting => {0}{1}", ex.ToString(), !string.IsNullOrWhiteSpace(jsonData) ? "\r\n" + jsonData : string.Empty));
            }
        }

        /// <summary>
        /// Text fields are escaped and quoted, and the amount and four ratings are inserted as
        /// unquoted numbers. No reply is sent.
        /// </summary>
        private void PostSurvey(TablePayRequest request)
        {
            SurveyResult survey = request.SurveyResult;
            string sql = "INSERT INTO [tblSurveyResults] ([server], [table], [check], [amount], [categoryRating_1], [categoryRating_2], [categoryRating_3], [categoryRating_4]) " +
                         string.Format("VALUES ('{0}', '{1}', '{2}', {3}, {4}, {5}, {6}, {7})",
                                       SqlEscape(survey.Server),
                                       SqlEscape(survey.Table),
                                       SqlEscape(survey.Check),
                                       survey.Amount,
                                       survey.CategoryRating_1,
                                       survey.CategoryRating_2,
                                       survey.CategoryRating_3,
                                       survey.CategoryRating_4);
            DBServer.ExecuteNonQuery(sql);
        }

        #region Posting Payments
        /// <summary>
        /// Inside a SQL transaction, this finds stored posted responses for the location, register,
        /// type, action and trans_no. The first whose request amount matches gets the new trans_no
        /// and is committed, replaces m_Response, and has its receipt rebuilt. No candidates give
        /// code 23; candidates with no matching amount give POST_NOT_APPROVED.
        /// </summary>
        private void ProcessPostingTrans()
        {
            dtsRequestRespone.tblResponseDataTable dtResponse = new dtsRequestRespone.tblResponseDataTable();
            dtsRequestRespone.tblRequestDataTable dtRequest = new dtsRequestRespone.tblRequestDataTable();
            SqlTransaction oTrans;

            try
            {
                using (SqlConnection oCnn = DBServer.DBCnn)
                {
                    oCnn.Open();
                    oTrans = oCnn.BeginTransaction();

                    using (dtsRequestResponeTableAdapters.tblResponseTableAdapter daResponse = new dtsRequestResponeTableAdapters.tblResponseTableAdapter())
                    {
                        daResponse.Connection = oCnn;
                        daResponse.Transaction = oTrans;
                        dtResponse = daResponse.GetPostingTrans(m_Request[0].location,
                                                                 m_Request[0].register,
                                                                 m_Request[0].request_type,
                                                                 m_Request[0].action_type,
                                                                 m_Request[0].trans_no);

                        if (dtResponse == null || dtResponse.Count == 0)
                        {
                            m_Response[0].resp_code = "23";
                            return;
                        }

                        using (dtsRequestResponeTableAdapters.tblRequestTableAdapter daRequest = new dtsRequestResponeTableAdapters.tblRequestTableAdapter())
                        {
                            daRequest.Connection = oCnn;
                            daRequest.Transaction = oTrans;

                            foreach (dtsRequestRespone.tblResponseRow oRow in dtResponse)
                            {
                                dtRequest = daRequest.GetDataByTransID(oRow.payl_trans_id);
                                if (dtRequest.Count > 0 && dtRequest[0].amount == m_Request[0].amount)
                                {
                                    dtRequest[0].trans_no = m_Request[0].trans_no;
                                    oRow.trans_no = m_Request[0].trans_no;

                                    daRequest.Update(dtRequest[0]);
                                    daResponse.Update(oRow);

                                    // Only a matched row is committed; without a match, the open
                                    // transaction ends when the connection is disposed.
                                    oTrans.Commit();

                                    //build receipt to send to the CSR
                                    m_Request.Clear();
                                    m_Response.Clear();
                                    m_Response.ImportRow(oRow);

                                    m_Response[0].resp_code = ((int)RESP_CODE.NORMAL).ToString();
                                    m_Response[0].resp_msg = "";

                                    //create receipt
                                    if (GlobalParams.CreateReceipt(m_Response[0].request_type, m_Response[0].action_type))
                                    {
                                        if (m_Response[0].request_type == "20")
                                        {
                                            //loyalty
                                            GiftLoyalMsgProcess oRespProc = new GiftLoyalMsgProcess(m_Request,
                                                                                                    m_Response);
                                            oRespProc.BuildApprovedReceipt("LOYALTY");

                                        }
                                        else if (m_Response[0].request_type == "10")
                                        {
                                            //gift
                                            GiftLoyalMsgProcess oRespProc = new GiftLoyalMsgProcess(m_Request,
                                                                                                    m_Response);
                                            oRespProc.BuildApprovedReceipt("GIFT");
                                        }
                                        else if (m_Response[0].request_type == "00" ||
                                                 m_Response[0].request_type == "15" ||
                                                 m_Response[0].request_type == "16" ||
                                                 m_Response[0].request_type == "17")
                                        {
                                            ClientSettings.CRDBParam cParams = new ClientSettings.CRDBParam();

                                            //card
                                            CrDbMsgProcess oCRDBMsgProc = new CrDbMsgProcess(m_Request, m_Response);
                                            oCRDBMsgProc.BuildApprovedReceipt(cParams, Convert.ToInt32((TAG_LIST.RESP_MSG)));
                                        }
                                    }

                                    //update card type code
                                    m_Response[0].card_code = DBServer.ClientCodeFromPayLinqCardName(m_Response[0].card_type);
                                    // The card code comes from the card type name, with the code
                                    // for UNKNOWN as the fallback.
                                    if (string.IsNullOrEmpty(m_Response[0].card_code))
                                    {
                                        m_Response[0].card_code = DBServer.ClientCodeFromPayLinqCardCode("UNKNOWN");
                                    }

                                    //return to POS
                                    break;
                                }
                            }
                        }
                    }

                    if (m_Response[0].resp_code != ((int)RESP_CODE.NORMAL).ToString())
                    {
                        m_Response[0].resp_code = ((int)RESP_CODE.POST_NOT_APPROVED).ToString();
                    }

                    oCnn.Close();
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLog(ex);
                m_Response[0].resp_code = ((int)RESP_CODE.SYS_ERROR).ToString();
            }
            finally
            {
                if (dtResponse != null) dtResponse.Dispose();
                if (dtRequest != null) dtRequest.Dispose();
            }
        }

        #endregion Posting Payments

        #region Processing Requests
        /// <summary>
        /// Replays the first queued redemption (10/10) with the incoming req_trans_id. The amount
        /// is lowered to the incoming one when that is smaller: queued 5000 with incoming 3200 runs
        /// as 3200, while incoming 6000 keeps 5000. An approval is acknowledged at once and the
        /// queue entry completed. The outcome fields are copied into this response.
        /// </summary>
        private void ProcessQueuedGiftCardRedemption()
        {
            Logger.WriteDebugLog($"TCPClientReq.ProcessQueuedGiftCardRedemption: Applying pending gift card redemption aginst incoming purchase for location {m_Request[0].location}, register {m_Request[0].register}");

            GiftCard gc = TransactionQueueController.GetQueuedGiftCardRedemption(m_Request[0].location, m_Request[0].register);

            //auth using original transaction XML
            TCPClientReq oReq = new TCPClientReq();
            // Index 0 assumes at least one queued redemption exists, which the caller has checked.
            string originalTrans = TransactionQueueController.GetQueuedTransactions(m_Request[0].location, m_Request[0].register, "10", "10")[0].TransactionXml;
            XmlDocument originalXml = new XmlDocument();
            originalXml.InnerXml = originalTrans;

            originalXml.ChildNodes[0]["REQ_TRANS_ID"].InnerText = m_Request[0].req_trans_id;

            //if incoming amount is less than original auth, update auth amount
            if (m_Request[0].amount < Convert.ToInt32(originalXml.ChildNodes[0]["AMOUNT"].InnerText))
            {
                originalXml.ChildNodes[0]["AMOUNT"].InnerText = m_Request[0].amount.ToString();
            }

            //process trans
            oReq.ProcessMessage(originalXml.InnerXml);

            //if approved, do autoack, complete redemption
            if (oReq.m_Response[0].resp_code == ((int)RESP_CODE.NORMAL).ToString())
            {
                string ackTrans = $"<TRANS><ACTION_TYPE>40</ACTION_TYPE><REQ_TRANS_ID>{oReq.m_Response[0].payl_trans_id}</REQ_TRANS_ID></TRANS>";
                TCPClientReq oAckReq = new TCPClientReq();
                oAckReq.ProcessMessage(ackTrans);

                Logger.WriteDebugLog($"TCPClientReq.ProcessQueuedGiftCardRedemption: Application of pending gift card redemption aginst incoming purchase succeeded for location {m_Request[0].location}, register {m_Request[0].register}");
                TransactionQueueController.CompleteQueuedGiftCardRedemption(m_Request[0].location, m_Request[0].register);
            }
            else
            {
                Logger.WriteDebugLog($"TCPClientReq.ProcessQueuedGiftCardRedemption: Application of pending gift card redemption aginst incoming purchase failed for location {m_Request[0].location}, register {m_Request[0].register} ({oReq.m_Response[0].resp_msg})");
            }

            //build response
            m_Response[0].amt_currency_code = oReq.m_Response[0].amt_currency_code;
            m_Response[0].card_code = oReq.m_Response[0].card_code;
            m_Response[0].card_entry_mode = oReq.m_Response[0].card_entry_mode;
            m_Response[0].card_no = oReq.m_Response[0].card_no;
            m_Response[0].card_type = oReq.m_Response[0].card_type;
            m_Response[0].g_card_balance = oReq.m_Response[0].g_card_balance;
            m_Response[0].isPartialApproval = oReq.m_Response[0].isPartialApproval;
            m_Response[0].processed_amt = oReq.m_Response[0].processed_amt;
            m_Response[0].recpt_customer = oReq.m_Response[0].recpt_customer;
            m_Response[0].recpt_merchant = oReq.m_Response[0].recpt_merchant;
            m_Response[0].resp_code = oReq.m_Response[0].resp_code;
            m_Response[0].resp_msg = oReq.m_Response[0].resp_msg;
            //DO NOT CHANGE.  REQUEST TRANS ID MUST STAY THE INCOMING ONE
            //so request response record get updated as well
            m_Response[0].payl_trans_id = oReq.m_Response[0].payl_trans_id;
        }

        private void ProcessOtherRequest()
        {
            // Only action 23, the trans-number post, is handled; other actions leave the default
            // response code.
            if (m_Request[0].action_type == "23")  //post trans no
            {
                ProcessPOSTransNoUpdate();
            }
        }

        /// <summary>
        /// req_trans_id carries the original payl_trans_id. The response and request rows get the
        /// POS trans number in both req_trans_id and trans_no, the receipts are rebuilt, and the
        /// stored CUST and MERC receipt texts are overwritten to match.
        /// </summary>
        private void ProcessPOSTransNoUpdate()
        {
            dtsRequestRespone.tblResponseDataTable dtResponse = null;
            dtsRequestRespone.tblRequestDataTable dtRequest = null;

            try
            {
                using (SqlConnection oCnn = DBServer.DBCnn)
                {
                    oCnn.Open();

                    using (dtsRequestResponeTableAdapters.tblResponseTableAdapter daResponse = new dtsRequestResponeTableAdapters.tblResponseTableAdapter())
                    {
                        daResponse.Connection = oCnn;
                        dtResponse = daResponse.GetTransByPayLID(m_Request[0].req_trans_id); //request trans id is the original payl trans id from resp. scan gun limitation

                        if (dtResponse.Count == 0)
                        {
                            m_Response[0].resp_code = ((int)RESP_CODE.INVALID_TRANSNO).ToString();
                            return;
                        }

                        dtResponse[0].req_trans_id = m_Request[0].trans_no.ToString();
                        dtResponse[0].trans_no = m_Request[0].trans_no;

                        daResponse.Update(dtResponse);
                    }

                    using (dtsRequestResponeTableAdapters.tblRequestTableAdapter daRequest = new dtsRequestResponeTableAdapters.tblRequestTableAdapter())
                    {
                        daRequest.Connection = oCnn;
                        dtRequest = daRequest.GetDataByTransID(m_Request[0].req_trans_id);//request trans id is the original payl trans id from resp. scan gun limitation
                        if (dtRequest.Count > 0)
                        {
                            dtRequest[0].req_trans_id = m_Request[0].trans_no.ToString();
                            dtRequest[0].trans_no = m_Request[0].trans_no;
                            daRequest.Update(dtRequest);
                        }
                        else
                        {
                            // Without a request row, the method returns after updating the
                            // response row, leaving the default response code.
                            return;
                        }
                    }

                    //regenerate receipt
                    if (dtRequest.Count > 0)
                    {
                        if (dtResponse[0].request_type == "00" ||
                            dtResponse[0].request_type == "15" ||
                            dtResponse[0].request_type == "16" ||
                            dtResponse[0].request_type == "17")
                        {
                            ClientSettings.CRDBParam cParams = new ClientSettings.CRDBParam();

                            //card
                            CrDbMsgProcess oCRDBMsgProc = new CrDbMsgProcess(dtRequest, dtResponse);
                            oCRDBMsgProc.BuildApprovedReceipt(cParams, Convert.ToInt32((TAG_LIST.RESP_MSG)));

                        }
                        else if (dtResponse[0].request_type == "10")
                        {
                            //gift
                            GiftLoyalMsgProcess oRespProc = new GiftLoyalMsgProcess(dtRequest, dtResponse);
                            oRespProc.BuildApprovedReceipt("GIFT");
                        }
                        else if (dtResponse[0].request_type == "20")
                        {
                            //loyalty
                            GiftLoyalMsgProcess oRespProc = new GiftLoyalMsgProcess(dtRequest, dtResponse);
                            oRespProc.BuildApprovedReceipt("LOYALTY");
                        }
                        else
                        {
                            //invalid
                            m_Response[0].resp_code = ((int)RESP_CODE.SYS_INVALID).ToString();
                            return;
                        }

                        //update receipt record to match new receipt
                        using (SqlCommand cmd = new SqlCommand())
                        {
                            cmd.Connection = oCnn;
                            cmd.CommandText = "UPDATE tblReceipt SET receipt_data = @RecptCustData WHERE payl_trans_id = @PaylTrans AND type = 'CUST';" +
                                  "UPDATE tblReceipt SET receipt_data = @RecptMercData WHERE payl_trans_id = @PaylTrans AND type = 'MERC';";
                            // Parameterized update; both statements share the payl_trans_id
                            // parameter.
                            cmd.Parameters.AddRange(new SqlParameter[] {
                                new SqlParameter("RecptCustData", dtResponse[0].recpt_customer),
                                new SqlParameter("RecptMercData", dtResponse[0].recpt_merchant),
                                new SqlParameter("PaylTrans", dtResponse[0].payl_trans_id)});
                            cmd.ExecuteNonQuery();
                        }
                    }
                }
                //return to POS
                m_Response[0].recpt_customer = dtResponse[0].recpt_customer;
                m_Response[0].recpt_merchant = dtResponse[0].recpt_merchant;
                m_Response[0].resp_code = ((int)RESP_CODE.NORMAL).ToString();
                m_Response[0].resp_msg = "";
            }
            finally
            {
                if (dtRequest != null)
                {
                    dtRequest.Dispose();
                }
                if (dtResponse != null)
                {
                    dtResponse.Dispose();
                }
            }
        }

        /// <summary>
        /// Checks run in order: credit/debit licence, default provider, then location allowed. The
        /// first failure sets its code. Otherwise the provider decides the handler, the subsystem
        /// event is hooked for the duration of processing, the result is posted, and
        /// ProcessorResponse is rebuilt from the handler's serialized response.
        /// </summary>
        private void ProcessRequest_CreditDebit()
        {
            CrDbMsgProcess oRespProc;
            if (!GlobalParams.PAYLLicence.DBCR)
            {
                m_Response[0].resp_code = ((int)RESP_CODE.SYS_INVALID).ToString();
            }
            else if (string.IsNullOrEmpty(GlobalParams.DefaultCRDBProvider)) //reject if no default value is provided
            {
                m_Response[0].resp_code = ((int)RESP_CODE.PROVIDER).ToString();
            }
            else if (!GlobalParams.AllowTransactionForLocation(m_Request[0].location))
            {
                m_Response[0].resp_code = ((int)RESP_CODE.TRANS_NOTALLOWED).ToString();
                // Inactive locations and expired seasonal licences share the code but get
                // different messages.
                if (GlobalParams.LocationsInactive.Contains(m_Request[0].location))
                {
                    m_Response[0].resp_msg = $"Transactions for Location {m_Request[0].location} are disabled (Location Inactive).  Please contact your administrator";
                }
                else
                {
                    m_Response[0].resp_msg = $"Transactions for Location {m_Request[0].location} are disabled (Seasonal License Expired).  Please contact your administrator";
                }
            }
            else
            {
                m_Request[0].provider = GlobalParams.DefaultCRDBProvider; //override no matter what
                switch (GlobalParams.DefaultCRDBProvider.ToUpper())
                {
                    case "PCCHARGE":
                        oRespProc = new BeldeTra.CrDbMsgProcess_NonTerminal(m_Request, m_Response);
                        break;
                    default:
                        oRespProc = new BeldeTra.CrDbMsgProcess(m_Request, m_Response);
                        oRespProc.AllowSplit = this.AllowSplit;
                        oRespProc.SplitNumber = this.SplitNumber;
                        break;
                }

                oRespProc.ProcessCom = m_oProcessor;
                oRespProc.RemoteClient = this;

                // While the handler runs, its begin and end events toggle
                // m_boolProcessingBySubSystem, so ReceiveData passes terminal traffic to
                // SubSystemHandling.
                oRespProc.SubSystemMsgProcessingEvent += new EventHandler<SubSystemComEvengArg>(SubSystemMsgProcessingEvent);
                oRespProc.ProcessMsgRequest("CRDB");
                oRespProc.SubSystemMsgProcessingEvent -= new EventHandler<SubSystemComEvengArg>(SubSystemMsgProcessingEvent);

                //posting payments
                if (oRespProc.ProcessorResponse != null && m_Request[0].request_type == "30")
                {
                    oRespProc.ProcessorResponse.AuthCode = oRespProc.Request.VoidOrigAthCode;
                    oRespProc.ProcessorResponse.InvoiceNo = oRespProc.Request.VoidOrigInvoiceNo;
                    oRespProc.ProcessorResponse.SequenceNumber = oRespProc.Request.VoidOrigAthCode;
                    oRespProc.ProcessorResponse.Trace = oRespProc.Request.VoidOrigTraceNumber;
                    oRespProc.ProcessorResponse.TermRefNo = oRespProc.Request.VoidOrigTrxRefNumber;
                }

                PostTransactionToDalnetoTrans(oRespProc.ProcessorResponse);

                try
                {
                    ProcessorResponse = new ProcessorResponseParam();

                    ProcessorResponse.DeSerializeXMLResponse(oRespProc.ProcessorResponse.SerializeResponse());
                }
                catch { }
            }
        }

        private void ProcessRequest_Loyalty()
        {
            GiftLoyalMsgProcess oRespProc;

            if (!GlobalParams.PAYLLicence.Loyalty)
            {
                m_Response[0].resp_code = ((int)RESP_CODE.SYS_INVALID).ToString();
            }
            else
            {
                //check if the settings is redeem and refund
                if (!(m_Request[0].action_type == "30"))
                {
                    // Except for voids, loyalty requests need both a card number and a provider.
                    if (String.IsNullOrEmpty(m_Request[0].card_no) || String.IsNullOrEmpty(m_Request[0].provider))
                    {
                        m_Response[0].resp_code = ((int)RESP_CODE.LOY_INVALID).ToString();
                        return;
                    }
                }

                oRespProc = new GiftLoyalMsgProcess(m_Request, m_Response);
                oRespProc.ProcessCom = m_oProcessor;
                oRespProc.ProcessMsgRequest(m_Request[0].provider, "LOYALTY");
            }
        }

        private void ProcessRequest_GiftCard()
        {
            GiftLoyalMsgProcess oRespProc;

            if (!GlobalParams.PAYLLicence.Gift)
            {
                m_Response[0].resp_code = ((int)RESP_CODE.SYS_INVALID).ToString();
            }
            else
            {
                oRespProc = new GiftLoyalMsgProcess(m_Request, m_Response);
                oRespProc.ProcessCom = m_oProcessor;
                oRespProc.ProcessMsgRequest(m_Request[0].provider, "GIFT");
            }
        }

        private void ProcessRequest_Settings()
        {
            ConfigMsgProcess oRespProc = new ConfigMsgProcess(m_Request, m_Response);
            // The settings handler is told whether the client is on this host.
            oRespProc.IsLocalMsgRequest = IsLocalPAYLinq();
            oRespProc.ProcessMsgRequest();
        }

        private void ProcessRequest_TablePayLegacy()
        {
            m_Request[0].provider = GlobalParams.TABLEPAYSetup.Provider;

            TablePayMsgProcess oTablePayMsg = new TablePayMsgProcess(m_Request, m_Response);
            Logger.WriteDebugLog("ProcessTablePayRequest");

            oTablePayMsg.ProcessCom = m_oProcessor;
            oTablePayMsg.AllowSplit = this.AllowSplit;
            oTablePayMsg.ProcessMsgRequest("TABLEPAY");

            try
            {
                ProcessorResponse = new ProcessorResponseParam();
                ProcessorResponse.DeSerializeXMLResponse(oTablePayMsg.ProcessorResponse.SerializeResponse());
                // The approved amount and card type come from the response row rather than from
                // the processor response.
                ProcessorResponse.ApprovedAmount = m_Response[0].processed_amt;
                ProcessorResponse.CardType = m_Response[0].card_code;
            }
            catch { }
        }

        /// <summary>
        /// Resolves the terminal by serial, then IP, then pathway, rejecting inactive ones. An
        /// unknown terminal is added after a licence check, using a per-platform ID prefix.
        /// Identifiers and usage data are updated, the request is processed and posted, and the
        /// response goes back on the socket or to the terminal.
        /// </summary>
        private void ProcessRequest_TablePay(TablePayRequest request)
        {
            bool isCloudLicense = GlobalParams.Platforms.Any(p => p.Value.ID.StartsWith("OMNIBRIDGE", StringComparison.InvariantCultureIgnoreCase) && p.Value.PlatformEnabled.TablePay);
            bool isNaLicense = GlobalParams.Platforms.Any(p => p.Value.ID.StartsWith("OMNIBRIDGE", StringComparison.InvariantCultureIgnoreCase) && p.Value.PlatformEnabled.TablePay && p.Value.TablePayHostLocale == RenvoliaPlatform.TablePayHostLocales.NA);

            //First validate license
            if (request.PFAMajorVer >= 5 && request.PFAMinorVer >= 881 && !string.IsNullOrWhiteSpace(request.ClientId))
            {
                if (!string.Equals(request.ClientId.Trim(), GlobalParams.PAYLSetup.RenvoliaClientID.Trim()))
                {
                    PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.TRACE, $"PFA Major Ver {request.PFAMajorVer}, PFA Minor Ver {request.PFAMinorVer}, Client Id {request.ClientId}");
                    PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.TRACE, $"* PFA License ({request.ClientId}) does not match PFW license ({GlobalParams.PAYLSetup.RenvoliaClientID})");
                    TablePayResponse response = TablePayResponse.RESPONSE_FAIL;
                    response.responseCode = ResultCodes.ERROR_LICENSE_MISMATCH;
                    response.SourceInterface = TablePayBase.POS_TERM_INTERFACES.RENVOLIA_STANDARD;
                    response.responseText = $"PFA License ({request.ClientId}) does not match PFW license ({GlobalParams.PAYLSetup.RenvoliaClientID})";
                    m_objClient.Client.Send(Encoding.UTF8.GetBytes(response.Xml));
                    return;
                }
            }

            string terminalId = string.Empty;
            string pathwayId = string.Empty;
            bool ipFound = false;
            bool serialFound = false;
            bool pathwayFound = false;

            // A terminal found by serial wins over one found by IP, which is used only when the
            // serial gave no ID.
            if (!string.IsNullOrWhiteSpace(request.TerminalSerialNumber))
            {
                string tid = GetTerminalIDBySerialNumber(request.TerminalSerialNumber);
                serialFound = !string.IsNullOrWhiteSpace(tid);
                if (serialFound)
                {
                    terminalId = tid;
                }
            }

            if (!string.IsNullOrWhiteSpace(request.TerminalIPAddress))
            {
                string tid = GetTerminalIDByIPAddress(request.TerminalIPAddress);
                ipFound = !string.IsNullOrWhiteSpace(tid);

                if (string.IsNullOrWhiteSpace(terminalId) && ipFound)
                {
                    terminalId = tid;
                }
            }

            if (isNaLicense && !string.IsNullOrWhiteSpace(request.PathwayId))
            {
                string tid = GetTerminalIDByPathwayId(request.PathwayId);
                pathwayFound = !string.IsNullOrWhiteSpace(tid);
                pathwayId = request.PathwayId;
                if (!pathwayFound)
                {
                    TablePayResponse response = TablePayResponse.RESPONSE_FAIL_TERMINALNOTCONFIGURED;
                    response.SourceInterface = TablePayBase.POS_TERM_INTERFACES.RENVOLIA_STANDARD;
                    response.responseText = $"Payment terminal ({request.PathwayId}) not configured";
                    m_objClient.Client.Send(Encoding.UTF8.GetBytes(response.Xml));
                    return;
                }
            }

            // Rejects a resolved terminal that is inactive, and a supplied serial that is unknown
            // and not active.
            if (!(string.IsNullOrWhiteSpace(terminalId) ||
                  GlobalParams.IsTerminalIdActive(terminalId)) ||

                (!serialFound &&
                 !string.IsNullOrWhiteSpace(request.TerminalSerialNumber) &&
                 !GlobalParams.IsTerminalSerialActive(request.TerminalSerialNumber)))
            {
                TablePayResponse response = TablePayResponse.RESPONSE_FAIL_TERMINALNOTCONFIGURED;
                response.SourceInterface = TablePayBase.POS_TERM_INTERFACES.RENVOLIA_STANDARD;
                response.terminalIp = request.TerminalIPAddress;
                response.responseText = "Payment terminal is inactive";
                m_objClient.Client.Send(Encoding.UTF8.GetBytes(response.Xml));

                return;
            }
            else
            {
                bool isTablePayPQ = !(GlobalParams.TablePayPlatform == null) && GlobalParams.Platforms.Any(p => p.Value.PlatformEnabled.TablePay);
                bool terminalSettingsChanged = false;
                // Runs only when no identifier matched, so this is the path that may add a new
                // terminal.
                if (!(serialFound || ipFound || pathwayFound))
                {
                    #region Verify License
                    int numLicRemain = 0;
                    bool verifyLicense = false;
                    try
                    {
                        numLicRemain = Program.WebServices.GetClientLocationTerminalLicensesRemaining(GlobalParams.PAYLSetup.RenvoliaClientID, GlobalParams.PAYLSetup.Loc);
                    }
                    catch (Exception e)
                    {
                        PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, $"Exception validating number of licenses remaining => {e.ToString()}");
                        PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.TRACE, "Skipping license validation due to system error");
                        // When the licence service fails, the count is not enforced and the
                        // terminal may be added.
                        verifyLicense = true;
                    }

                    if (!verifyLicense && numLicRemain <= 0)
                    {
                        PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.TRACE, $"Insufficient licenses remaining ({numLicRemain}) to add new terminal");
                        TablePayResponse response = TablePayResponse.RESPONSE_FAIL_TERMINALNOTCONFIGURED;

                        response.SourceInterface = TablePayBase.POS_TERM_INTERFACES.RENVOLIA_STANDARD;
                        response.terminalIp = request.TerminalIPAddress;
                        response.responseText = "Insufficient licenses remaining to add terminal";
                        m_objClient.Client.Send(Encoding.UTF8.GetBytes(response.Xml));
                        return;
                    }
                    else if (verifyLicense)
                    {
                        PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.TRACE, "Terminal added while license validation offline!");
                    }
                    #endregion 

                    if (GlobalParams.Platforms.Any(p => p.Value.PlatformEnabled.TablePay))
                    {
                        if (GlobalParams.Platforms.Any(p => p.Value.ID.StartsWith("INGIWL", StringComparison.InvariantCultureIgnoreCase) && p.Value.PlatformEnabled.TablePay))
                        {
                            if (!serialFound)
                            {
                            GetRandomKey:
                                //randomize terminal id
                                string newTerminalId = System.Convert.ToBase64String(Encoding.ASCII.GetBytes(Guid.NewGuid().ToString())).ToUpper().Substring(0, 5);
                                //Set terminal id
                                terminalId = $"IPAT_{newTerminalId}";

                                //verify terminal id is not existing
                                string sqlCount = $"SELECT COUNT(*) FROM [tblTerminal] WHERE [terminal_id]='{terminalId}'";
                                // The suffix is the first five characters of the upper-cased
                                // base64 of a GUID's text. A new one is drawn while a terminal
                                // with the same ID exists.
                                if ((int)DBServer.LookUpValue(sqlCount) > 0)
                                {
                                    goto GetRandomKey;
                                }
                                string currentLocation = (string)DBServer.LookUpValue("SELECT [installationLocationId] FROM [tblAppInfo]"); //the add terminal virtual proc will use the client default location

                                //add terminal if not found
                                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.TRACE,
                                                            $"Unregistered Terminal Serial # {request.TerminalSerialNumber} detected, adding to Terminals list");
                                // The insert template takes ID, IP, port text, location, serial
                                // and a final literal 2. This platform adds terminals with an
                                // empty IP and NULL port.
                                string sqlInsTerminal = string.Format(__SQL_Statements.TERMINALS_ADDTERMINAL,
                                    terminalId,
                                    string.Empty,
                                    "NULL",
                                    currentLocation,
                                    SqlEscape(request.TerminalSerialNumber),
                                    2);

                                DBServer.ExecuteNonQuery(sqlInsTerminal);
                                // The found flags now reflect which identifiers were supplied, so
                                // later steps treat the terminal as known.
                                ipFound = !string.IsNullOrWhiteSpace(request.TerminalIPAddress);
                                serialFound = !string.IsNullOrWhiteSpace(request.TerminalSerialNumber);
                                terminalSettingsChanged = true;
                            }
                            else
                            {
                                //check if ip differ
                                if (!ipFound)
                                {
                                    if (!string.IsNullOrWhiteSpace(request.TerminalIPAddress))
                                    {
                                        DBServer.ExecuteNonQuery($"UPDATE [tblTerminal] SET [ethernet_ip]='{SqlEscape(request.TerminalIPAddress)}' WHERE [serialNumber]='{SqlEscape(request.TerminalSerialNumber)}'");
                                        terminalSettingsChanged = true;
                                    }
                                }
                            }
                        }
                        else if (GlobalParams.Platforms.Any(p => p.Value.ID.StartsWith("CLOVER", StringComparison.InvariantCultureIgnoreCase) && p.Value.PlatformEnabled.TablePay))
                        {
                            PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.TRACE, $"ERROR: Terminal Entry not found for IP {request.TerminalIPAddress}/Serial {request.TerminalSerialNumber}, auto adding");
                            // Under this platform a terminal is added only when neither IP nor
                            // serial matched. Otherwise a missing serial is written to the row
                            // found by IP.
                            if (!ipFound && !serialFound)
                            {
                            GetRandomKey:
                                //randomize terminal id
                                string newTerminalId = System.Convert.ToBase64String(Encoding.ASCII.GetBytes(Guid.NewGuid().ToString())).ToUpper().Substring(0, 5);
                                //Set terminal id
                                terminalId = $"CLVR_{newTerminalId}";

                                //verify terminal id is not existing
                                string sqlCount = $"SELECT COUNT(*) FROM [tblTerminal] WHERE [terminal_id]='{terminalId}'";
                                if ((int)DBServer.LookUpValue(sqlCount) > 0)
                                {
                                    goto GetRandomKey;
                                }

                                string currentLocation = (string)DBServer.LookUpValue("SELECT [installationLocationId] FROM [tblAppInfo]"); // the add terminal virtual proc will use the client default location

                                //add terminal if not found
                                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.TRACE,
                                            $"Unregistered Terminal IP {request.TerminalIPAddress} detected, adding to Terminals list");
                                string sqlInsTerminal = string.Format(__SQL_Statements.TERMINALS_ADDTERMINAL,
                                    terminalId,
                                    SqlEscape(request.TerminalIPAddress),
                                    "3000",
                                    currentLocation,
                                    SqlEscape(request.TerminalSerialNumber),
                                    2);

                                DBServer.ExecuteNonQuery(sqlInsTerminal);
                                ipFound = !string.IsNullOrWhiteSpace(request.TerminalIPAddress);
                                serialFound = !string.IsNullOrWhiteSpace(request.TerminalSerialNumber);
                                terminalSettingsChanged = true;
                            }
                            else
                            {
                                //update serial number
                                if (!serialFound)
                                {
                                    if (!string.IsNullOrWhiteSpace(request.TerminalSerialNumber))
                                    {
                                        //update terminal serial number
                                        DBServer.ExecuteNonQuery($"UPDATE [tblTerminal] SET [serialNumber]='{SqlEscape(request.TerminalSerialNumber)}' WHERE [ethernet_ip]='{SqlEscape(request.TerminalIPAddress)}'");
                                        terminalSettingsChanged = true;
                                    }
                                }
                            }
                        }
                        else if (GlobalParams.Platforms.Any(p => p.Value.ID.StartsWith("OMNIBRIDGE", StringComparison.InvariantCultureIgnoreCase) && p.Value.PlatformEnabled.TablePay))
                        {
                            //If this is a cloud link, we don't care about the CRDB connectivity. We will support this legacy process for now.
                            if (GlobalParams.Platforms.First(p => p.Value.ID.StartsWith("OMNIBRIDGE", StringComparison.InvariantCultureIgnoreCase) && p.Value.PlatformEnabled.TablePay).Value.TablePayHostLocale == RenvoliaPlatform.TablePayHostLocales.INTERNATIONAL)
                            {
                                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.TRACE, $"Terminal Entry not found for IP {request.TerminalIPAddress}/Serial {request.TerminalSerialNumber}, auto adding");
                                if (!ipFound && !serialFound)
                                {
                                GetRandomKey:
                                    //randomize terminal id
                                    string newTerminalId = System.Convert.ToBase64String(Encoding.ASCII.GetBytes(Guid.NewGuid().ToString())).ToUpper().Substring(0, 5);
                                    //Set terminal id
                                    terminalId = $"PFA_{newTerminalId}";

                                    //verify terminal id is not existing
                                    string sqlCount = $"SELECT COUNT(*) FROM [tblTerminal] WHERE [terminal_id]='{terminalId}'";
                                    if ((int)DBServer.LookUpValue(sqlCount) > 0)
                                    {
                                        goto GetRandomKey;
                                    }

                                    string currentLocation = (string)DBServer.LookUpValue("SELECT [installationLocationId] FROM [tblAppInfo]"); // the add terminal virtual proc will use the client default location

                                    //add terminal if not found
                                    PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.TRACE,
                                                $"Unregistered Terminal IP {request.TerminalIPAddress} detected, adding to Terminals list");
                                    string sqlInsTerminal = string.Format(__SQL_Statements.TERMINALS_ADDTERMINAL,
                                        terminalId,
                                        SqlEscape(request.TerminalIPAddress),
                                        "3000",
                                        currentLocation,
                                        SqlEscape(request.TerminalSerialNumber),
                                        2);

                                    DBServer.ExecuteNonQuery(sqlInsTerminal);
                                    ipFound = !string.IsNullOrWhiteSpace(request.TerminalIPAddress);
                                    serialFound = !string.IsNullOrWhiteSpace(request.TerminalSerialNumber);
                                    terminalSettingsChanged = true;
                                }
                                else
                                {
                                    //update ip address
                                    if (!ipFound)
                                    {
                                        if (!string.IsNullOrWhiteSpace(request.TerminalIPAddress))
                                        {
                                            DBServer.ExecuteNonQuery($"UPDATE [tblTerminal] SET [ethernet_ip]='{SqlEscape(request.TerminalIPAddress)}' WHERE [serialNumber]='{SqlEscape(request.TerminalSerialNumber)}'");
                                            terminalSettingsChanged = true;
                                        }
                                    }
                                    else if (!serialFound)
                                    {
                                        if (!string.IsNullOrWhiteSpace(request.TerminalSerialNumber))
                                        {
                                            //update terminal serial number
                                            DBServer.ExecuteNonQuery($"UPDATE [tblTerminal] SET [serialNumber]='{SqlEscape(request.TerminalSerialNumber)}' WHERE [ethernet_ip]='{SqlEscape(request.TerminalIPAddress)}'");
                                            terminalSettingsChanged = true;
                                        }
                                    }
                                }
                            }
                            //If this is a PathwayLink license, the CRDB processor needs to be validated
                            else if (GlobalParams.Platforms.First(p => p.Value.ID.StartsWith("OMNIBRIDGE", StringComparison.InvariantCultureIgnoreCase) && p.Value.PlatformEnabled.TablePay).Value.TablePayHostLocale == RenvoliaPlatform.TablePayHostLocales.NA && !pathwayFound)
                            {
                                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.TRACE, $"Terminal Entry not found for Pathway ID {request.PathwayId}");
                                TablePayResponse response = TablePayResponse.RESPONSE_FAIL_TERMINALNOTCONFIGURED;
                                response.SourceInterface = TablePayBase.POS_TERM_INTERFACES.RENVOLIA_STANDARD;
                                response.terminalIp = request.TerminalIPAddress;
                                response.responseText = $"PATHWAY Terminal Id {request.PathwayId} not found"; 
                                m_objClient.Client.Send(Encoding.UTF8.GetBytes(response.Xml));
                                return;
                            }
                           
                        }
                        else if (GlobalParams.Platforms.Any(p => p.Value.ID.StartsWith("FENDAZOMOVE5000", StringComparison.InvariantCultureIgnoreCase) && p.Value.PlatformEnabled.TablePay))
                        {
                            if (!serialFound)
                            {
                            GetRandomKey:
                                //randomize terminal id
                                string newTerminalId = System.Convert.ToBase64String(Encoding.ASCII.GetBytes(Guid.NewGuid().ToString())).ToUpper().Substring(0, 5);
                                //Set terminal id
                                terminalId = $"MNRS_{newTerminalId}";

                                //verify terminal id is not existing
                                string sqlCount = $"SELECT COUNT(*) FROM [tblTerminal] WHERE [terminal_id]='{terminalId}'";
                                if ((int)DBServer.LookUpValue(sqlCount) > 0)
                                {
                                    goto GetRandomKey;
                                }
                                string currentLocation = (string)DBServer.LookUpValue("SELECT [installationLocationId] FROM [tblAppInfo]"); //the add terminal virtual proc will use the client default location

                                //add terminal if not found
                                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.TRACE,
                                                            $"Unregistered Terminal Serial # {request.TerminalSerialNumber} detected, adding to Terminals list");
                                string sqlInsTerminal = string.Format(__SQL_Statements.TERMINALS_ADDTERMINAL,
                                    terminalId,
                                    string.Empty,
                                    "NULL",
                                    currentLocation,
                                    SqlEscape(request.TerminalSerialNumber),
                                    2);

                                DBServer.ExecuteNonQuery(sqlInsTerminal);
                                ipFound = !string.IsNullOrWhiteSpace(request.TerminalIPAddress);
                                serialFound = !string.IsNullOrWhiteSpace(request.TerminalSerialNumber);
                                terminalSettingsChanged = true;
                            }
                            else
                            {
                                //check if ip differ
                                if (!ipFound)
                                {
                                    if (!string.IsNullOrWhiteSpace(request.TerminalIPAddress))
                                    {
                                        DBServer.ExecuteNonQuery($"UPDATE [tblTerminal] SET [ethernet_ip]='{SqlEscape(request.TerminalIPAddress)}' WHERE [serialNumber]='{SqlEscape(request.TerminalSerialNumber)}'");
                                        terminalSettingsChanged = true;
                                    }
                                }
                            }
                        }
                        else
                        {
                            PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.TRACE,
                                $"ERROR: Terminal Entry not found for IP {request.TerminalIPAddress}/Serial {request.TerminalSerialNumber}");
                            TablePayResponse response = TablePayResponse.RESPONSE_FAIL_TERMINALNOTCONFIGURED;
                            response.SourceInterface = TablePayBase.POS_TERM_INTERFACES.RENVOLIA_STANDARD;
                            response.terminalIp = request.TerminalIPAddress;
                            response.responseText = $"Cannot find Terminal with IP {request.TerminalIPAddress}, Serial {request.TerminalSerialNumber}";
                            m_objClient.Client.Send(Encoding.UTF8.GetBytes(response.Xml));

                            return;
                        }
                    }

                    // When table pay is enabled and the terminal is still unidentified after these
                    // steps, the request is rejected.
                    if (isTablePayPQ && !(ipFound || serialFound || pathwayFound))
                    {
                        PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.TRACE,
                                $"Terminal Entry not found for IP {request.TerminalIPAddress}/Serial {request.TerminalSerialNumber}/PATHWAY ID {request.PathwayId}");
                        TablePayResponse response = TablePayResponse.RESPONSE_FAIL_TERMINALNOTCONFIGURED;
                        response.SourceInterface = TablePayBase.POS_TERM_INTERFACES.RENVOLIA_STANDARD;
                        response.terminalIp = request.TerminalIPAddress;
                        response.responseText = $"Cannot find Terminal with IP {request.TerminalIPAddress}, Serial {request.TerminalSerialNumber}";
                        m_objClient.Client.Send(Encoding.UTF8.GetBytes(response.Xml));
                        return;
                    }
                } //!(serialFound || ipFound || pathWayFound): LICENSE CHECK SECTION

                //check to see if serial got changed and update table
                if (!pathwayFound && ipFound && !serialFound && !string.IsNullOrWhiteSpace(request.TerminalSerialNumber))
                {
                    PayLTool.PayLLogger.WriteCommMsg($"Updating terminal {terminalId}, setting serial number {request.TerminalSerialNumber}");
                    DBServer.ExecuteNonQuery($"UPDATE [tblTerminal] SET [serialNumber]='{SqlEscape(request.TerminalSerialNumber)}' WHERE [terminal_id]='{SqlEscape(terminalId)}' AND [isDeleted]=0");
                    terminalSettingsChanged = true; //force saving of terminal key
                    serialFound = true;
                }

                if(pathwayFound && !serialFound && !string.IsNullOrWhiteSpace(request.TerminalSerialNumber))
                {
                    PayLTool.PayLLogger.WriteCommMsg($"Assigning serial number {request.TerminalSerialNumber} to PATHWAY ID {request.PathwayId}");
                    string sqlUpdatePathway = $"UPDATE [tblTerminal] SET [serialNumber]='{SqlEscape(request.TerminalSerialNumber)}' WHERE [pathway_id]='{SqlEscape(pathwayId)}' AND [isDeleted]=0";
                    DBServer.ExecuteNonQuery(sqlUpdatePathway);
                    terminalSettingsChanged = true; //force saving of terminal key
                    serialFound = true;
                }

                // Runs on every table-pay request: terminals not linked to a register lose their
                // IP, and terminals with no IP, serial or pathway are marked deleted.
                DBServer.ExecuteNonQuery("UPDATE [tblterminal] SET [ethernet_ip]='' WHERE [terminal_id] NOT IN (SELECT [terminal_id] FROM [tblRegisterTerminal])");
                DBServer.ExecuteNonQuery("UPDATE [tblterminal] SET [isDeleted]=1 WHERE ([ethernet_ip] IS NULL OR [ethernet_ip] = '') AND ([serialNumber] IS NULL OR [serialNumber] = '') AND ([pathway_id] IS NULL OR [pathway_id] = '')");

                string sqlCanDeliver = $"SELECT [deliveryEnabled] FROM [tblTerminal] WHERE ([ethernet_ip] <> '' AND [ethernet_ip]='{SqlEscape(request.TerminalIPAddress)}') OR [terminal_id]='{SqlEscape(terminalId)}';";
                bool isDeliverEnabled = false;
                object oResult = DBServer.LookUpValue(sqlCanDeliver);
                // The delivery flag is stored as text, and only a value that parses as true
                // enables delivery.
                if (oResult is string && bool.TryParse((string)oResult, out isDeliverEnabled) && isDeliverEnabled)
                {
                    request.DeliveryEnabled = true;
                }

                if (!string.IsNullOrWhiteSpace(terminalId))
                {
                    GlobalParams.UpdateTerminalLastUsedDate(terminalId: terminalId);
                    GlobalParams.SetTerminalUsageType(terminalId: terminalId, usageType: GlobalEnums.TerminalUsageTypes.TablePay);
                }
                else if (serialFound)
                {
                    GlobalParams.UpdateTerminalLastUsedDate(serialNumber: request.TerminalSerialNumber);
                    GlobalParams.SetTerminalUsageType(serialNumber: request.TerminalSerialNumber, usageType: GlobalEnums.TerminalUsageTypes.TablePay);
                }
                else if (pathwayFound)
                {
                    GlobalParams.UpdateTerminalLastUsedDate(pathwayId: pathwayId);
                    GlobalParams.SetTerminalUsageType(pathwayId: pathwayId, usageType: GlobalEnums.TerminalUsageTypes.TablePay);
                }

                if (terminalSettingsChanged)
                {
                    PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.TRACE, "Terminal Changes detected, setting Has Terminal Changes flag");
                    string sqlSetHasChangesFlag = $"UPDATE [tblAppInfo] SET [hasTerminalChanges]=1";
                    DBServer.ExecuteNonQuery(sqlSetHasChangesFlag);
                }

                TablePayResponse tablePayResponse = TablePayProcessor.ProcessRequest(request);

                #region Posting Payments
                try
                {
                    // m_Request is null here unless ProcessMessage ran earlier on this instance;
                    // an empty table throws, and the exception is ignored.
                    request.PaymentResponse.TerminalID = terminalId;
                    if (m_Request != null)
                    {
                        m_Request[0].register = "TABLEPAY";
                    }
                }
                catch (Exception) { }

                if (request.RequestType == RequestTypes.postPayment)
                {
                    PostTransactionToDalnetoTrans(request.PaymentResponse, registerId: "TablePay");
                    if (request.PaymentResponse != null)
                    {
                        DBConnector.SetPFADeviceProcessor(request.PaymentResponse.DeviceProcessor);
                        DBConnector.SetPFADeviceType(request.PaymentResponse.DeviceType);
                    }
                }
                #endregion

                tablePayResponse.transactionToken = request.TransactionToken;

                // The response is sent when a completion notice is requested or the result is not
                // SUCCESS_CHECKSETTLED. If the socket is gone, a new connection goes to the
                // terminal IP on the configured pull port, and the looked-up port only goes into
                // the response body.
                if (request.SendTransactionCompleteNotification || tablePayResponse.responseCode != ResultCodes.SUCCESS_CHECKSETTLED)
                {
                    try
                    {
                        if (m_objClient == null || !m_objClient.Client.Connected)
                        {
                            m_objClient = new TcpClient();
                            GetTerminalPortByIPAddress(out int port, request.TerminalIPAddress);
                            tablePayResponse.terminalIp = request.TerminalIPAddress;
                            tablePayResponse.terminalPort = port;
                            m_objClient.Connect(IPAddress.Parse(request.TerminalIPAddress), GlobalParams.TABLEPAYSetup.PullPort);
                        }

                        m_objClient.Client.Send(Encoding.UTF8.GetBytes(tablePayResponse.Xml));
                    }
                    catch (Exception ex)
                    {
                        Logger.WriteErrorLog($"TCPClientReq.ReceiveData:  Error sending TablePay summary to terminal {ex.ToString()}");
                    }
                }
            }
        }

        #region UNIO Add-in
        /// <summary>
        /// Register and terminal IDs are required. A Print request with paragraphs is forwarded raw
        /// to the terminal's IP and port from tblTerminal, with no reply on success. An empty print
        /// returns without any reply, and other actions go to ProcessRequest_UNIOForResponse.
        /// </summary>
        private void ProcessRequest_UNIO(UNIOMessage request)
        {
            Action<UNIOMessage> sendResponse = new Action<UNIOMessage>((response) =>
            {
                try
                {
                    if(m_objClient != null && m_objClient.Connected)
                    {
                        m_objClient.Client.Send(Encoding.UTF8.GetBytes(response.XML));
                    }
                }
                finally
                {

                }
            });

            if(string.IsNullOrWhiteSpace(request.RegisterId) || string.IsNullOrWhiteSpace(request.TerminalId))
            {
                UNIOMessage response = new UNIOMessage();
                response.ResultType = UNIOMessage.ResultTypes.ERROR;
                response.ResponseValue = "Register and Terminal ID required";
                sendResponse(response);
            }
            else
            {
                switch(request.Action)
                {
                    case UNIOMessage.ACTIONTYPES.Print:
                        if(request.PrintRequest.Message.Paragraphs.Count == 0)
                        {
                            return;
                        }

                        string terminalIp;
                        int terminalPort = 0;

                        try
                        {
                            terminalIp = (string)DBServer.LookUpValue($"SELECT [ethernet_ip] FROM [tblTerminal] WHERE [terminal_id]='{SqlEscape(request.TerminalId)}'");
                        }
                        catch(Exception)
                        {
                            UNIOMessage response = new UNIOMessage();
                            response.ResultType = UNIOMessage.ResultTypes.ERROR;
                            response.ResponseValue = $"Terminal ID {request.TerminalId} not found";
                            sendResponse(response);
                            return;
                        }

                        try
                        {
                            // Casting a missing port to int throws, which is answered as "Terminal
                            // ID ... not found".
                            terminalPort = (int)DBServer.LookUpValue($"SELECT [port_number] FROM [tblTerminal] WHERE [terminal_id]='{SqlEscape(request.TerminalId)}'");
                        }
                        catch(Exception)
                        {
                            UNIOMessage response = new UNIOMessage();
                            response.ResultType = UNIOMessage.ResultTypes.ERROR;
                            response.ResponseValue = $"Terminal ID {request.TerminalId} not found";
                            sendResponse(response);
                            return;
                        }

                        if(string.IsNullOrWhiteSpace(terminalIp) ||
                           terminalPort == 0)
                        {
                            UNIOMessage response = new UNIOMessage();
                            response.ResultType = UNIOMessage.ResultTypes.ERROR;
                            response.ResponseValue = $"Terminal not configured";
                            sendResponse(response);
                            return;
                        }

                        // Delivery to the terminal is fire-and-forget, and connection or send
                        // errors are ignored.
                        try
                        {
                            System.Net.Sockets.TcpClient cnn = new System.Net.Sockets.TcpClient();
                            cnn.Connect(terminalIp, terminalPort);
                            cnn.Client.Send(Encoding.UTF8.GetBytes(request.XML));
                        }
                        catch(Exception)
                        {
                        }

                        break;

                    default:
                        ProcessRequest_UNIOForResponse(request);
                        break;
                }
            }
        }

        private void ProcessRequest_UNIOForResponse(UNIOMessage request)
        {
        }
        #endregion
        #endregion Processing Requests

        #region Receive Data and Process Requests
        /// <summary>
        /// Callback function to read from the stream.
        /// </summary>
        private void ReceiveData(IAsyncResult ar)
        {
            // Each callback reads one chunk. The data is refused when services are disabled, the
            // installation is not operational, or another request is running, and is passed
            // through during subsystem control. Otherwise the chunk is buffered, the read
            // re-armed, and any complete message processed. The refusal paths return without
            // re-arming the read, so no more data is read on that connection.
            int intBytesRead = 0;
            int intMsgStart;
            int intMsgEnd;
            bool boolIsXMLData;
            string strMsgData;

            try
            {
                // A null state means the read was not started with a client, so the callback
                // ignores it.
                if (ar.AsyncState == null) return;
                intBytesRead = 0;
                m_objClient = (TcpClient)ar.AsyncState;

                try
                {
                    intBytesRead = m_objClient.Client.EndReceive(ar);
                }
                catch (NullReferenceException)
                {
                    //probably not initialized 
                    m_boolProcessing = false;
                    // An uninitialized socket stops the loop and clears the busy flag.
                    return;
                }
                Logger.WriteDebugLog("msg length: " + intBytesRead);
                // A read of zero bytes means the peer closed; the server is notified and the read
                // is not re-armed.
                if (intBytesRead == 0)
                {
                    InformServerCnnReset();

                }
                else
                {
                    //validate merc id ( check valid for PayLinq)
                    if (!GlobalParams.WEBSERVICES_COMMUNICATIONENABLED)
                    {
                        SendData(BuildErrorResponse(((int)RESP_CODE.SYS_ERROR).ToString(), "Renvolia Server Mismatch, transactions disabled"));
                        return;
                    }

                    //check for merc id change
                    //v4.3.1
                    if (GlobalParams.RenvoliaRuntimeConfiguration.ConfigurationLevel != GlobalProperties.INSTALLATION_CONFIGURATION_LEVELS.OPERATIONAL ||
                        GlobalParams.RenvoliaRuntimeConfiguration.TransactionLevel == ca.renvolia.SynoRex.GlobalProperties.INSTALLATION_TRANSACTION_LEVELS.TECHNICIAN)
                    {
                        string notAllowed = string.Empty;
                        // The message depends on the configuration level. Levels not listed here
                        // send an empty message.
                        switch (GlobalParams.RenvoliaRuntimeConfiguration.ConfigurationLevel)
                        {
                            case ca.renvolia.SynoRex.GlobalProperties.INSTALLATION_CONFIGURATION_LEVELS.OPERATIONAL:
                                notAllowed = string.Format("No Transactions Allowed: {0}", GlobalParams.RenvoliaRuntimeConfiguration.TransactionLevel.ToString());
                                break;

                            case ca.renvolia.SynoRex.GlobalProperties.INSTALLATION_CONFIGURATION_LEVELS.PRINT:
                            case ca.renvolia.SynoRex.GlobalProperties.INSTALLATION_CONFIGURATION_LEVELS.SETTINGS:
                                notAllowed = "Transactions will not be processed while in Configuration Mode";
                                break;

                            default:
                                break;

                        }
                        SendData(BuildErrorResponse(((int)RESP_CODE.SYS_ERROR).ToString(), notAllowed));
                        return;
                    }
                    else if (m_boolProcessing && !m_boolProcessingBySubSystem)
                    {
                        SendData(BuildErrorResponse(((int)RESP_CODE.SYS_ERROR).ToString(), "Server is busy processing previous request"));
                        return;
                    }

                    // While a subsystem owns the connection, each chunk goes to SubSystemHandling
                    // instead of the buffer.
                    if (m_boolProcessingBySubSystem && SubSystemHandling != null)
                    {
                        strMsgData = Messaging.UnpackClientMessage(Encoding.ASCII.GetString(m_bytRecData, 0, intBytesRead));
                        SubSystemHandling(strMsgData);
                        m_objClient.Client.BeginReceive(m_bytRecData, 0, READ_SIZE, 0, new AsyncCallback(ReceiveData), m_objClient);
                    }
                    else
                    {
                        m_sbData.Append(Messaging.UnpackClientMessage(Encoding.ASCII.GetString(m_bytRecData, 0, intBytesRead)));
                        // The buffer must be cleared before the read is re-armed, because the same
                        // array receives the next chunk. The next callback can then run while this
                        // one processes; the lock on m_sbData keeps buffer inspection to one
                        // callback at a time.
                        Array.Clear(m_bytRecData, 0, READ_SIZE);
                        m_objClient.Client.BeginReceive(m_bytRecData, 0, READ_SIZE, 0, new AsyncCallback(ReceiveData), m_objClient);

                        Logger.WriteDebugLog("m_sbData          : " + m_sbData);
                        lock (m_sbData)
                        {
                            intMsgStart = 0;
                            intMsgEnd = 0;

                            // Markers are searched in an upper-cased copy, with the end marker
                            // searched after the start.
                            intMsgStart = m_sbData.ToString().ToUpper().IndexOf(MSG_START_INDICATOR, 0);
                            intMsgEnd = m_sbData.ToString().ToUpper().IndexOf(MSG_END_INDICATOR, intMsgStart + 1);
                            Logger.WriteDebugLog("msg start: " + intMsgStart);
                            Logger.WriteDebugLog("msg end: " + intMsgEnd);

                            boolIsXMLData = false;
                            string strData = m_sbData.ToString().ToUpper();
                            // The whole buffer counts as a document when it starts with "<root>"
                            // and ends with "</root>", or starts with "<root" and ends with "/>";
                            // for example, "<ROOT><X/></ROOT>" passes. Text in braces counts as
                            // JSON.
                            if (strData.IndexOf("<") == 0 && strData.IndexOf(">") > 2)
                            {
                                string strXMLHead = strData.Substring(1, strData.IndexOf(">") - 1);
                                boolIsXMLData = (strData.StartsWith(string.Format("<{0}>", strXMLHead)) && strData.EndsWith(string.Format("</{0}>", strXMLHead))) ||
                                                (strData.StartsWith(string.Format("<{0}", strXMLHead)) && strData.EndsWith("/>"));
                            }
                            else if (strData.StartsWith("{") && strData.EndsWith("}"))
                            {
                                boolIsXMLData = true;
                            }
                            else
                                boolIsXMLData = false;

                            // A framed TRANS message is processed from its start marker through
                            // the end marker. For example, a start of 0 and an end of 50 give a
                            // length of 58, which covers the eight characters of "</TRANS>". The
                            // buffer is then emptied, dropping any trailing text.
                            if (intMsgStart >= 0 && intMsgEnd > 0)
                            {
                                m_boolProcessing = true;
                                try
                                {
                                    ProcessMessage(m_sbData.ToString().Substring(intMsgStart, intMsgEnd + MSG_END_INDICATOR.Length - intMsgStart));
                                }
                                finally
                                {
                                    m_boolProcessing = false;
                                    m_sbData.Length = 0;
                                }
                            }
                            else if (m_sbData.ToString().ToUpper().IndexOf(MSG_PTTREQ_START_INDICATOR) >= 0 && m_sbData.ToString().ToUpper().IndexOf(MSG_PTTREQ_END_INDICATOR) > 0)
                            {
                                //handshake is not captured under here
                            }
                            else if (boolIsXMLData)
                            {
                                // A complete document that arrives while busy is dropped from
                                // processing with a trace entry, and the buffer is kept.
                                if (m_boolProcessing)
                                {
                                    PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.TRACE, "SKIPPING DUPLIATE REQUEST" + m_sbData.ToString());
                                    return;
                                }


                                m_boolProcessing = true;
                                try
                                {
                                // Routing checks run in order and the first match wins. Matching
                                // uses case-sensitive Contains on the original text: table-pay XML
                                // or JSON first, then UNIO, runtime updates, configuration
                                // updates, terminal utility, taxi and transaction utility.
                                if (m_sbData.ToString().Contains("<TablePayRequest") ||
                                    m_sbData.ToString().StartsWith($"{{") && strData.EndsWith("}"))
                                {
                                    PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.TRACE, "PROCESSING TABLEPAY => " + m_sbData.ToString());
                                    TablePayRequest response;
                                    if (m_sbData.ToString().StartsWith($"{{") && strData.EndsWith("}"))
                                    {
                                        response = JsonConvert.DeserializeObject<TablePayRequest>(m_sbData.ToString());
                                    }
                                    else
                                    {
                                        response = new TablePayRequest(m_sbData.ToString());
                                    }

                                    if (response.RequestType == RequestTypes.postSurvey)
                                    {
                                        PostSurvey(response);
                                    }
                                    else
                                    {
                                        ProcessRequest_TablePay(response);
                                    }
                                }
                                else if (m_sbData.ToString().Contains("<UNIO"))
                                {
                                    UNIOMessage response = new UNIOMessage(m_sbData.ToString());
                                    ProcessRequest_UNIO(response);
                                }
                                else if (m_sbData.ToString().Contains("ProcessorRuntimeConfigurationUpdate"))
                                {
                                    ProcessAddInRequest(m_sbData.ToString());
                                }
                                else if (m_sbData.ToString().Contains($"{RenvoliaConfigurationUpdate.__XMLROOTNODENAME}"))
                                {
                                    ProcessConfigurationUpdate(m_sbData.ToString());
                                }
                                else if (m_sbData.ToString().Contains($"TERMINALUTILITYTRANSACTION"))
                                {
                                    ca.renvolia.TerminalUtilityTransaction request = new ca.renvolia.TerminalUtilityTransaction()
                                    {
                                        XML = m_sbData.ToString()
                                    };
                                    ProcessTerminalUtilityRequest(request);
                                }
                                else if (m_sbData.ToString().Contains("TAXIPAYREQUEST"))
                                {
                                    TaxiPayRequest response = new TaxiPayRequest()
                                    {
                                        Xml = m_sbData.ToString()
                                    };

                                    ProcessTaxiPayRequest(response);
                                }
                                else if (m_sbData.ToString().Contains("TRANSACTIONUTILITYREQUEST"))
                                {
                                    ca.renvolia.TransactionUtilityRequest request = new ca.renvolia.TransactionUtilityRequest()
                                    {
                                        XML = m_sbData.ToString()
                                    };

                                    ProcessTransactionUtilityRequestRequest(request);
                                }
                                }
                                finally
                                {
                                    m_boolProcessing = false;
                                    m_sbData.Length = 0;
                                }
                            }

                            // When the buffer grows past READ_SIZE characters without forming a
                            // message, the client gets an error, the connection is closed, and the
                            // server is notified.
                            if (!m_boolProcessing && m_sbData.Length > READ_SIZE)
                            {
                                Logger.WriteDebugLog("too many invalid");
                                SendData(BuildErrorResponse(((int)RESP_CODE.SYS_ERROR).ToString(), "Too many invalid requests. Connection reset"));
                                m_sbData.Length = 0;
                                m_objClient.GetStream().Close();
                                m_objClient.Close();
                                InformServerCnnReset();
                            }
                        }
                    }
                }
            }
            catch (ObjectDisposedException)
            {
                m_boolProcessing = false;
            }
            catch (SocketException oEx)
            {
                // Socket errors before any message leave nothing to record. After one, the fail
                // row is written with code 304.
                if (this.m_Response == null)
                {
                    //no need to create receipt; no responses were found
                    return;
                }
                else
                {
                    bool displaymessage = false;

                    m_boolProcessing = false;

                    InformServerCnnReset();

                    // Abort, reset, process-limit and disconnect errors get "Communication error";
                    // others get "Client connection was terminated".
                    switch (oEx.SocketErrorCode)
                    {
                        case SocketError.ConnectionAborted:
                        case SocketError.ConnectionReset:
                        case SocketError.ProcessLimit:
                        case SocketError.Disconnecting:
                            Logger.WriteLog(oEx);
                            break;

                        default:
                            displaymessage = true;
                            Logger.WriteLog(oEx);
                            break;
                    }

                    m_Response[0].resp_code = "304";
                    if (displaymessage)
                        m_Response[0].resp_msg = "Client connection was terminated";
                    else
                        m_Response[0].resp_msg = "Communication error";

                    SaveFailResponseToDB(false);
                }
            }
            catch (Exception oEx)
            {
                Logger.WriteLog(oEx);
            }
        }

        /// <summary>
        /// Copies the response row into the fail table. Initialize writes the "System Failure"
        /// placeholder that IsDuplicateReq recognises. Otherwise the placeholder is deleted first
        /// and the real outcome written. Both cases stamp the current date (dd/MM/yyyy) and time
        /// (HH:mm:ss).
        /// </summary>
        private void SaveFailResponseToDB(bool Initialize)
        {
            BeldeTra.dtsRequestResponeTableAdapters.tblResponseFailTableAdapter da = new BeldeTra.dtsRequestResponeTableAdapters.tblResponseFailTableAdapter();
            dtsRequestRespone.tblResponseFailDataTable tblResp = new dtsRequestRespone.tblResponseFailDataTable();

            try
            {
                using (SqlConnection oCnn = DBServer.DBCnn)
                {
                    oCnn.Open();

                    da.Connection = oCnn;

                    tblResp.Merge(m_Response, false, MissingSchemaAction.Ignore);

                    if (tblResp.Count > 0)
                    {

                        if (Initialize)
                            tblResp[0].resp_msg = "System Failure"; //mark as system failure 
                        else
                            DeleteFailResponse();

                        tblResp[0].trans_date = DateTime.Today.ToString("dd/MM/yyyy");
                        tblResp[0].trans_time = DateTime.Now.ToString("HH:mm:ss");
                        da.Update(tblResp);
                    }
                }
            }
            catch (Exception oEx)
            {
                Logger.WriteLog(oEx);
            }
            finally
            {
                da.Dispose();
                tblResp.Dispose();
            }
        }

        /// <summary>
        /// Stores the customer and merchant receipts, each with a "DUPLICATE" header. The merchant
        /// header uses the installation language and the customer header the customer's language. A
        /// default word is used when no text is configured. With no merchant receipt, the merchant
        /// row reuses the customer receipt.
        /// </summary>
        private void SaveTransReceipt()
        {
            dtsRequestRespone.tblReceiptDataTable tblRecpt = new dtsRequestRespone.tblReceiptDataTable();
            dtsRequestResponeTableAdapters.tblReceiptTableAdapter da = new dtsRequestResponeTableAdapters.tblReceiptTableAdapter();
            BeldeTra.dtsOtherSettingsTableAdapters.tblReceiptTextTableAdapter daRecptText = new BeldeTra.dtsOtherSettingsTableAdapters.tblReceiptTextTableAdapter();
            dtsOtherSettings.tblReceiptTextDataTable dtRecptText = new dtsOtherSettings.tblReceiptTextDataTable();

            string strDupMsgCust = string.Empty;
            string strDupMsgMerc = string.Empty;

            try
            {
                daRecptText.Connection = DBServer.DBCnn;

                // Index 0 assumes the receipt-text table has a row for the language; an empty
                // table throws, and the exception is logged.
                daRecptText.Fill(dtRecptText, "CRDB", GlobalParams.PAYLSetup.LangCode);
                if (!dtRecptText[0].IsduplicateNull())
                {
                    strDupMsgMerc = dtRecptText[0].duplicate;
                }
                else
                {
                    strDupMsgMerc = "DUPLICATE";
                }

                string langCode = (!m_Response[0].Iscust_langNull() && !string.IsNullOrWhiteSpace(m_Response[0].cust_lang)) ? m_Response[0].cust_lang : GlobalParams.PAYLSetup.LangCode;
                dtRecptText.Clear();
                daRecptText.Fill(dtRecptText, "CRDB", langCode);
                if (!dtRecptText[0].IsduplicateNull())
                {
                    strDupMsgCust = dtRecptText[0].duplicate;
                }
                else
                {
                    strDupMsgCust = "DUPLICATE";
                }

                dtRecptText.Dispose();
                daRecptText.Dispose();

                da.Connection = DBServer.DBCnn;

                string[] strCustRecp = m_Response[0].recpt_customer.Split(new string[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries);

                strDupMsgCust = "**** " + strDupMsgCust + " ****";
                strDupMsgMerc = "**** " + strDupMsgMerc + " ****";

                if (strCustRecp.Length > 0)
                {
                    if (strCustRecp[0].Length > 19)
                    {
                        // PadRight receives the first line's length minus the header's length. For
                        // example, a 40-character first line and the 19-character header "****
                        // DUPLICATE ****" give PadRight(21), which adds two spaces.
                        strDupMsgCust = strDupMsgCust.PadRight(strCustRecp[0].Length - strDupMsgCust.Length) + "\r\n\r\n";
                        strDupMsgMerc = strDupMsgMerc.PadRight(strCustRecp[0].Length - strDupMsgMerc.Length) + "\r\n\r\n";
                    }
                    else
                    {
                        strDupMsgCust += "\r\n\r\n";
                        strDupMsgMerc += "\r\n\r\n";
                    }
                }
                else
                {
                    strDupMsgCust += "\r\n\r\n";
                    strDupMsgMerc += "\r\n\r\n";
                }

                if (!m_Response[0].Isrecpt_customerNull())
                    tblRecpt.AddtblReceiptRow(m_Response[0].payl_trans_id, "CUST", strDupMsgCust + m_Response[0].recpt_customer);

                if (!m_Response[0].Isrecpt_merchantNull())
                {
                    tblRecpt.AddtblReceiptRow(m_Response[0].payl_trans_id, "MERC", strDupMsgMerc + m_Response[0].recpt_merchant);
                }
                else if (!m_Response[0].Isrecpt_customerNull())
                {
                    tblRecpt.AddtblReceiptRow(m_Response[0].payl_trans_id, "MERC", strDupMsgMerc + m_Response[0].recpt_customer);
                }

                if (tblRecpt.Count > 0) //no file transaction should not save—used to avoid initial saving when no response is sent
                    da.Update(tblRecpt);
            }
            catch (Exception oEx)
            {
                Logger.WriteLog(oEx);
            }
            finally
            {
                tblRecpt.Dispose();
                da.Dispose();
            }
        }

        /// <summary>
        /// Same receipt logic for tables passed in by the caller instead of this instance's
        /// response.
        /// </summary>
        internal static void SaveTransReceipt(dtsRequestRespone.tblRequestDataTable requestDataTable, dtsRequestRespone.tblResponseDataTable responseDataTable)
        {
            dtsRequestRespone.tblReceiptDataTable tblRecpt = new dtsRequestRespone.tblReceiptDataTable();
            dtsRequestResponeTableAdapters.tblReceiptTableAdapter da = new dtsRequestResponeTableAdapters.tblReceiptTableAdapter();
            BeldeTra.dtsOtherSettingsTableAdapters.tblReceiptTextTableAdapter daRecptText = new BeldeTra.dtsOtherSettingsTableAdapters.tblReceiptTextTableAdapter();
            dtsOtherSettings.tblReceiptTextDataTable dtRecptText = new dtsOtherSettings.tblReceiptTextDataTable();

            string strDupMsgCust = string.Empty;
            string strDupMsgMerc = string.Empty;

            try
            {
                daRecptText.Connection = DBServer.DBCnn;

                daRecptText.Fill(dtRecptText, "CRDB", GlobalParams.PAYLSetup.LangCode);
                if (!dtRecptText[0].IsduplicateNull())
                {
                    strDupMsgMerc = dtRecptText[0].duplicate;
                }
                else
                {
                    strDupMsgMerc = "DUPLICATE";
                }

                string langCode = (!responseDataTable[0].Iscust_langNull() && !string.IsNullOrWhiteSpace(responseDataTable[0].cust_lang)) ? responseDataTable[0].cust_lang : GlobalParams.PAYLSetup.LangCode;
                dtRecptText.Clear();
                daRecptText.Fill(dtRecptText, "CRDB", langCode);
                if (!dtRecptText[0].IsduplicateNull())
                {
                    strDupMsgCust = dtRecptText[0].duplicate;
                }
                else
                {
                    strDupMsgCust = "DUPLICATE";
                }

                dtRecptText.Dispose();
                daRecptText.Dispose();

                da.Connection = DBServer.DBCnn;

                string[] strCustRecp = responseDataTable[0].recpt_customer.Split(new string[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries);

                strDupMsgCust = "**** " + strDupMsgCust + " ****";
                strDupMsgMerc = "**** " + strDupMsgMerc + " ****";

                if (strCustRecp.Length > 0)
                {
                    if (strCustRecp[0].Length > 19)
                    {
                        strDupMsgCust = strDupMsgCust.PadRight(strCustRecp[0].Length - strDupMsgCust.Length) + "\r\n\r\n";
                        strDupMsgMerc = strDupMsgMerc.PadRight(strCustRecp[0].Length - strDupMsgMerc.Length) + "\r\n\r\n";
                    }
                    else
                    {
                        strDupMsgCust += "\r\n\r\n";
                        strDupMsgMerc += "\r\n\r\n";
                    }
                }
                else
                {
                    strDupMsgCust += "\r\n\r\n";
                    strDupMsgMerc += "\r\n\r\n";
                }

                if (!responseDataTable[0].Isrecpt_customerNull())
                    tblRecpt.AddtblReceiptRow(responseDataTable[0].payl_trans_id, "CUST", strDupMsgCust + responseDataTable[0].recpt_customer);

                if (!responseDataTable[0].Isrecpt_merchantNull())
                {
                    tblRecpt.AddtblReceiptRow(responseDataTable[0].payl_trans_id, "MERC", strDupMsgMerc + responseDataTable[0].recpt_merchant);
                }
                else if (!responseDataTable[0].Isrecpt_customerNull())
                {
                    tblRecpt.AddtblReceiptRow(responseDataTable[0].payl_trans_id, "MERC", strDupMsgMerc + responseDataTable[0].recpt_customer);
                }

                if (tblRecpt.Count > 0) //no file transaction should not save—used to avoid initial saving when no response is sent
                    da.Update(tblRecpt);
            }
            catch (Exception oEx)
            {
                Logger.WriteLog(oEx);
            }
            finally
            {
                tblRecpt.Dispose();
                da.Dispose();
            }
        }

        /// <summary>
        /// Logs the message with the signature content replaced, then sends it wrapped in TRANS
        /// markers as UTF-8 when connected. Without a client, or with a closed connection, the
        /// message is only logged.
        /// </summary>
        private void SendData(string NoWrapMsg)
        {
            string excludeSignature = string.Empty;

            if (NoWrapMsg.Contains("<Signature>") &&
                NoWrapMsg.IndexOf("<Signature>") + "<Signature>".Length + 1 < NoWrapMsg.IndexOf("</Signature>"))
            {
                excludeSignature = NoWrapMsg.Substring(0, NoWrapMsg.IndexOf("<Signature>")) + "<Signature>{signature excluded}</Signature>" + NoWrapMsg.Substring(NoWrapMsg.IndexOf("</Signature>") + "</Signature>".Length);
            }
            else
                excludeSignature = NoWrapMsg;
            if (m_objClient == null)
            {
                PayLTool.PayLLogger.WriteCommMsg($"BeldeTra.TcpClientReq.SendData: {excludeSignature}",
                                        GlobalParams.PAYLSetup.LogPtree,
                                        1);
            }
            else if (m_objClient.Client != null && m_objClient.Client.Connected)
            {
                PayLTool.PayLLogger.WriteCommMsg($"BeldeTra.TcpClientReq.SendData: {excludeSignature}",
                                        GlobalParams.PAYLSetup.LogPtree,
                                        1);

                //old model for support of Escape Sequences
                m_objClient.Client.Send(Encoding.UTF8.GetBytes(MSG_START_INDICATOR + NoWrapMsg + MSG_END_INDICATOR));
            }
            else
            {
                PayLTool.PayLLogger.WriteCommMsg($"BeldeTra.TcpClientReq.SendData: PAYMENT RESPONSE => CLIENT NOT CONNECTED{excludeSignature}",
                                        GlobalParams.PAYLSetup.LogPtree,
                                        1);

                //special log
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, "BeldeTra.TcpClientReq.SendData: PAYMENT RESPONSE => CLIENT NOT CONNECTED!");
            }
        }

        /// <summary>
        /// Begin and end events toggle pass-through mode; other event types change nothing.
        /// </summary>
        public void SubSystemMsgProcessingEvent(object sender, SubSystemComEvengArg e)
        {
            if (e.EventType == SubSystemComEvengArg.MsgEventType.SubSystemHandleComBegin)
                m_boolProcessingBySubSystem = true;
            else if (e.EventType == SubSystemComEvengArg.MsgEventType.SubSystemHandleComEnd)
                m_boolProcessingBySubSystem = false;
        }

        /// <summary>
        /// Splits the track at the first "=". The part before it loses semicolons and the part
        /// after it loses question marks. The result is expDate, then cardNum, then keyReference.
        /// Input shorter than the offsets used throws, and ProcessMessage's catch reports the
        /// error.
        /// </summary>
        private string ParseFiservGiftCardTrack(string cardNumber)
        {
            /* for fiserv
              * SAMPLE:
              *  %E?;5253285500003631=17043262700043200=?*
                E   - special char
                525328550000363 - cardnumber
                1   - separator
                704 - exp mm/yy
                32627  - pymt service restriction code
                000432 = encrypted track data header
                00    = desciminator
                0     = typeof account
                100 = encoding method
                4     = encryption version key
                0     = key encoding format
                03 = encryption key serial ref
                1  = encryption key set ref
                2D4 = device id
                05  = data emcoding and pad indicator
                000005D5  = encryption counter

                04ADE27E54F8470A	= encrypted key data (16)

                2480750D11E91752C2CBB09387DBE107	= encrypted data (32)

                18EC712B = crc (8)

                17043	= separator and exp date (5)
              */
            string track1data = cardNumber.Substring(0, cardNumber.IndexOf("=")).Trim(new char[] { ';' });
            string track2data = cardNumber.Substring(cardNumber.IndexOf("=") + 1).Trim(new char[] { '?' });

            // cardNum is eight characters of the first part starting at index 7.
            string cardNum = track1data.Substring(7, 8);
            // expDate joins character 12 and characters 14–15 of the second part with character 6
            // of the first part.
            string expDate = string.Format("{0}{1}{2}", track2data.Substring(12, 1), track2data.Substring(14, 2), track1data.Substring(6, 1));
            string str3 = track2data.Substring(0, 4);// 1727 treat this as modifier number
            string modifierNum = track2data.Substring(4, 3);//000 to 999  treat this as a modifer number
            // keyReference is characters 16–19 of the second part.
            string keyReference = track2data.Substring(16, 4);

            return string.Format("{0}{1}{2}", expDate, cardNum, keyReference);
        }
        #endregion receive data and process requests
        /// <summary>
        /// Shared by every instance; PAYLinqTransID increments it, so the first ID generated ends
        /// in 02.
        /// </summary>
        static int m_intRequestCounter = 1;

        /// <summary>
        /// Signature of SubSystemHandling, which receives each unpacked chunk during subsystem
        /// control.
        /// </summary>
        public delegate void MsgProcessHandler(string Msg);

    }
}
