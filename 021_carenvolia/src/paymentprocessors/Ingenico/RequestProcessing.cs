/*
 * Runs one payment request against a card terminal over TCP and turns the terminal's reply into a
 * serialized response. ProcessMessage deserializes the request, maps its action code to a terminal
 * service id, and opens or borrows a connection through InitComComponent. It then builds a message
 * of FS-separated fields, frames it with MessageToByteArray, and keeps reading replies until the
 * status field stops asking for more parts. The merged fields fill m_strctResp, which is
 * serialized on every return path, failures included. The connection lives in m_tcpClient, shared
 * by InitComComponent, ProcessMessage and Dispose, while the request counter and terminal options
 * come from static members of another class.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Sockets;
using System.Text;

namespace ca.renvolia.paymentprocessors.Ingenico
{
    class RequestProcessing : IDisposable
    {
        public String TokenID { get; set; }
        #region Constants

        /// <summary>
        /// Field separator: each field on the wire starts with this character, followed by its
        /// 2-character id and then its value.
        /// </summary>
        internal const char __MSG_FS = (char)0x1C;
        /// <summary>
        /// RS followed by GS marks the line breaks inside receipt fields, which the receipt helper
        /// in ProcessMessage splits on.
        /// </summary>
        internal const char __MSG_GS = (char)0x1D;               
        internal const char __MSG_RS = (char)0x1E;
        const String RESPONSE_CODE_REFIX = "SPSI_RC_";
        #endregion //Constants

        #region Constructors
        public RequestProcessing()
        {
        }
        #endregion //Constructors

        #region Properties
        /// <summary>
        /// Size of each Receive call's buffer; longer replies are assembled from several reads into
        /// one MemoryStream, so this does not cap a reply's length.
        /// </summary>
        internal static int SPSI_MAX_PACKET_LEN = 1024;

        private int intACKTTOMilliSec = 5000;
        private int intKeepAliveInterval = 1000;
        private int intTransTOMilliSec = 120000;
        #endregion //Properties

        #region Class Variables
        private char? MSG_STX = (char)0x02;
        private char? MSG_ETX= (char)0x03;
        internal int m_intLogProc;
        internal ZenbeVia.ProcessorRequestParamCrDB m_strctReq = new ZenbeVia.ProcessorRequestParamCrDB();
        internal ZenbeVia.ProcessorResponseParam m_strctResp = new ZenbeVia.ProcessorResponseParam();
        internal TcpClient m_tcpClient;
        #endregion //Class Variables

        #region IDisposable Members

        /// <summary>
        /// ProcessMessage already closes or drops the connection itself, so this only matters when
        /// an exception leaves m_tcpClient set.
        /// </summary>
        public void Dispose()
        {
            if (m_tcpClient != null)
            { 
                m_tcpClient.Close();
                m_tcpClient = null;
            }
        }
        #endregion IDisposable Members	

        #region Implementation

        /// <summary>
        /// Sets m_tcpClient, which ProcessMessage needs before sending. It either opens a new
        /// connection, using CompType as the host and SerialPort parsed as the port number, or
        /// borrows a pooled connection keyed by the request's transaction token. Both throws here
        /// reach ProcessMessage's general catch, giving response code -1.
        /// </summary>
        private void InitComComponent()
        {
            if (m_strctReq.CompType == "SERIAL")
            {

                throw new NotSupportedException("Serial communication is not supported");
            }
            else
            {
                if (m_strctReq.TablePayTransactionToken == Guid.Empty)
                {
                    m_tcpClient = new TcpClient(m_strctReq.CompType, int.Parse(m_strctReq.SerialPort));
                }
                else
                {
                    // A token with no pool entry leaves m_tcpClient as it was, so the null check
                    // below catches it.
                    if (TablePay.TablePayProcessorListener._terminalConnectionPool.ContainsKey(m_strctReq.TablePayTransactionToken))
                    {
                        m_tcpClient = TablePay.TablePayProcessorListener._terminalConnectionPool[m_strctReq.TablePayTransactionToken].TcpClient;
                    }
                    if (m_tcpClient == null || !m_tcpClient.Connected)
                    {
                        throw new Exception("TablePay transaction token supplied, but connection not found or is closed");
                    }

                }
            }
        }

        /// <summary>
        /// Pads the shared counter to at least two digits without changing it: 7 gives "07", and
        /// 123 stays "123".
        /// </summary>
        internal string GetNextServiceRequestNumber()
        {
            return Ingenico_ict250_TablePay.m_intServiceRequestNumber.ToString().PadLeft(2, '0');
        }

        internal string GetResponseCodeResourceName(string responseCode)
        {
            // A code of "5" gives "SPSI_RC_005"; a code already three or more digits long is kept
            // as is.
            return String.Format("{0}{1}", RESPONSE_CODE_REFIX, responseCode.PadLeft(3, '0'));
        }

        /// <summary>
        /// Prefixes the ASCII bytes with a 2-byte length, high byte first, on either byte order.
        /// For a 300-byte message (0x012C) on a little-endian machine, size is {0x2C,0x01,0,0};
        /// inserting size[0] and then size[1] at the front gives 0x01, 0x2C. Lengths above 65535
        /// lose their upper bytes.
        /// </summary>
        internal byte[] MessageToByteArray(string message)
        {
            List<byte> data = Encoding.ASCII.GetBytes(message).ToList();
            byte[] size= BitConverter.GetBytes(data.Count);

            if (BitConverter.IsLittleEndian)
            {
                data.Insert(0, size[0]); data.Insert(0, size[1]);
            }
            else
            {
                data.Insert(0, size[3]); data.Insert(0, size[2]);
            }
            return data.ToArray();
        }

        /// <summary>
        /// Runs one processor-port request on the terminal and returns the serialized response. The
        /// terminal exchange is the one this class is framed for: 2-byte length, then FS + 2-char
        /// field id + value, led by 15 (request number), 09 (protocol) and 13 (service id); a reply
        /// whose 11 is P01/P02/P03 has more parts, each asked for with the header alone.
        /// </summary>
        public string ProcessMessage(string Parameters)
        {
            try
            {
                m_strctReq.DeSerializeXMLRequest(Parameters);
                // A missing or non-numeric TransTO falls back to two minutes, which becomes the
                // socket's receive timeout below.
                if (!int.TryParse(m_strctReq.TransTO, out intTransTOMilliSec))
                    intTransTOMilliSec = 120000;

                string serviceId;
                switch (m_strctReq.Action)
                {
                    // Action 00 is a sale whose service id depends on shared terminal options:
                    // mail/telephone order takes precedence over tip prompting, so with both set
                    // the id is "04".
                    case "00": serviceId = Ingenico_ict250_TablePay._telephoneMailOrder ? "04" : Ingenico_ict250_TablePay._promptForTip ? "03" : "01"; break;
                    case "10": serviceId = "05"; break;
                    case "30": serviceId = "06"; break;
                    case "51":
                    case "53": serviceId = "31"; break;
                    case "55": serviceId = "30"; break;
                    case "29": serviceId = "99"; break;
                    default:
                        m_strctResp.ResponseCode = "-1";
                        m_strctResp.Verbiage = "Unsupported functionality: " + m_strctReq.Action;
                        return m_strctResp.SerializeResponse();
                }

                InitComComponent();
                m_tcpClient.ReceiveTimeout = intTransTOMilliSec;
                // A counter supplied with the request overwrites the shared static one before the
                // header is built, so it affects later requests too.
                if (!String.IsNullOrWhiteSpace(m_strctReq.CustomValue.TerminalTransCounter))
                    Ingenico_ict250_TablePay.m_intServiceRequestNumber = Convert.ToInt32(m_strctReq.CustomValue.TerminalTransCounter);

                // The header is kept apart from the full message because follow-up requests for
                // further reply parts send the header alone.
                string header = __MSG_FS + "15" + GetNextServiceRequestNumber() + __MSG_FS + "0902" + __MSG_FS + "13" + serviceId;
                string message = header;
                // Services 99, 30 and 31 carry no amount field; 01, 03 and 04 add the invoice
                // number, 05 the original authorization code and invoice, and 06 the original
                // reference number.
                if (serviceId != "99" && serviceId != "30" && serviceId != "31") message += __MSG_FS + "01" + m_strctReq.Amount;
                if (serviceId == "01" || serviceId == "03" || serviceId == "04") message += __MSG_FS + "72" + m_strctReq.InvoiceNumber;
                if (serviceId == "05") message += __MSG_FS + "03" + m_strctReq.VoidOrigAthCode + __MSG_FS + "72" + m_strctReq.VoidOrigInvoiceNo;
                if (serviceId == "06") message += __MSG_FS + "75" + m_strctReq.VoidOrigTrxRefNumber;
                if (serviceId == "31") message += __MSG_FS + "080";
                if (m_strctReq.UseManualCardEntry) message += __MSG_FS + "681";
                message += __MSG_FS + "40" + (Ingenico_ict250_TablePay.TERMINALOPTION_PRINTATTERMINAL ? "1" : "0") + "11";

                var reply = new Dictionary<string, string>();
                m_tcpClient.Client.Send(MessageToByteArray(message));
                while (true)
                {
                    var received = new System.IO.MemoryStream();
                    byte[] buffer = new byte[SPSI_MAX_PACKET_LEN];
                    int count;
                    do
                    {
                        // Reads until a read returns 0 bytes or nothing more is waiting on the
                        // socket; a silent terminal makes Receive throw a SocketException once the
                        // receive timeout passes.
                        count = m_tcpClient.Client.Receive(buffer);
                        received.Write(buffer, 0, count);
                    } while (count != 0 && m_tcpClient.Client.Available > 0);
                    // Two bytes or fewer is at most the length prefix, so there are no fields to
                    // parse and the loop ends.
                    if (received.Length <= 2)
                        break;

                    // Later parts add to the earlier ones; the header keeps its first value and 11 the last.
                    foreach (string field in Encoding.ASCII.GetString(received.ToArray(), 2, (int)received.Length - 2).Split(new[] { __MSG_FS }, StringSplitOptions.RemoveEmptyEntries))
                    {
                        if (field.Length < 2) continue;
                        string id = field.Substring(0, 2);
                        // For example, parts carrying 64 "AB" and then 64 "CD" leave reply["64"]
                        // as "ABCD", while a second 15 is ignored.
                        if (!reply.ContainsKey(id) || id == "11") reply[id] = field.Substring(2);
                        else if (id != "15" && id != "09" && id != "13") reply[id] += field.Substring(2);
                    }
                    // The loop goes on only while field 11 starts with "P0"; any other status, or
                    // none, ends the exchange.
                    if (!reply.ContainsKey("11") || !reply["11"].StartsWith("P0"))
                        break;
                    m_tcpClient.Client.Send(MessageToByteArray(header));
                }
                // A pooled connection stays open for its owner; only a connection opened here is
                // closed, and either way the reference is dropped, so Dispose will not close the
                // pooled one.
                if (m_strctReq.TablePayTransactionToken == Guid.Empty)
                    m_tcpClient.Close();
                m_tcpClient = null;

                // Missing fields read as empty strings, so the response never holds null for them.
                Func<string, string> get = id => reply.ContainsKey(id) ? reply[id] : String.Empty;
                // Each RS+GS-separated segment has its first 6 characters dropped when it is
                // longer than 6. The segments are then joined with newlines, so "AAAAAAline1"
                // followed by RS+GS and "BBBBBBline2" becomes two lines, "line1" and "line2".
                Func<string, string> receipt = text => String.Join(Environment.NewLine, text.Split(new[] { "" + __MSG_RS + __MSG_GS }, StringSplitOptions.None).Select(x => x.Length > 6 ? x.Substring(6) : x));
                m_strctResp.TransStatus = get("11");
                m_strctResp.AuthCode = get("03");
                m_strctResp.CardNumber = get("06");
                m_strctResp.Tip = get("02");
                m_strctResp.TransDate = get("41");
                m_strctResp.TransTime = get("42");
                m_strctResp.InvoiceNo = get("72");
                m_strctResp.TermRefNo = get("75");
                m_strctResp.TransactionReferenceNumber = get("75");
                m_strctResp.SequenceNumber = get("12");
                m_strctResp.BatchNo = get("43");
                m_strctResp.TerminalID = get("38");
                m_strctResp.HostRespText = get("31");
                m_strctResp.CardEntryMode = get("66");
                // Services 30 and 31 return one receipt in field 65, which is used for both
                // copies; other services send the terminal copy in 39 and the merchant copy in 64.
                m_strctResp.TerminalReceipt = receipt(serviceId == "30" || serviceId == "31" ? get("65") : get("39"));
                m_strctResp.MerchantReceipt = receipt(serviceId == "30" || serviceId == "31" ? get("65") : get("64"));

                if (get("11") == "000")
                {
                    int amount, tip;
                    int.TryParse(get("01"), out amount);
                    int.TryParse(get("02"), out tip);
                    m_strctResp.ResponseCode = "0";
                    // With tip prompting (service 03), the approved amount is field 01 plus field
                    // 02: 1000 and 150 give "1150". A value that does not parse counts as 0. Other
                    // services pass field 01 through unchanged.
                    m_strctResp.ApprovedAmount = serviceId == "03" ? (amount + tip).ToString() : get("01");
                    switch (get("07"))
                    {
                        case "V": m_strctResp.CardType = "VISA"; break;
                        case "M": m_strctResp.CardType = "M/C"; break;
                        case "AX": m_strctResp.CardType = "AMEX"; break;
                        case "DI": m_strctResp.CardType = "DISCOVER"; break;
                        case "P":
                        case "PI": m_strctResp.CardType = "DEBIT"; break;
                        default: m_strctResp.CardType = "UNKNOWN"; break;
                    }
                }
                else
                {
                    // Any status other than "000" fails, with response code 11 for service 99 and
                    // 2 for the others. The verbiage prefers the host text in field 31 and
                    // otherwise reports the raw status.
                    m_strctResp.ResponseCode = serviceId == "99" ? "11" : "2";
                    m_strctResp.Verbiage = !String.IsNullOrWhiteSpace(get("31")) ? get("31") : "Transaction not completed (" + get("11") + ")";
                }
            }
            catch (SocketException ex)
            {
                // Unreachable or silent terminal: 200, as for the other terminal processors.
                m_strctResp.ResponseCode = ex.SocketErrorCode == SocketError.ConnectionRefused || ex.SocketErrorCode == SocketError.TimedOut ? "200" : "-1";
                m_strctResp.Verbiage = ex.Message;
            }
            catch (Exception ex)
            {
                // Covers parse, pooling and deserialization failures; m_tcpClient is not closed
                // here, which is left to Dispose.
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }
            return m_strctResp.SerializeResponse();
        }

        #endregion //Implementation

    }
}
