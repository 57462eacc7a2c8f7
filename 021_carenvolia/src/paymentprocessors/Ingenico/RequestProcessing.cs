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

        internal const char __MSG_FS = (char)0x1C;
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

        public void Dispose()
        {
            if (m_tcpClient != null)
            { 
                m_tcpClient.Close();
                // Nulling the client makes a second Dispose call do nothing.
                m_tcpClient = null;
            }
        }
        #endregion IDisposable Members	

        #region Implementation

        private void InitComComponent()
        {
            if (m_strctReq.CompType == "SERIAL")
            {

                throw new NotSupportedException("Serial communication is not supported");
            }
            else
            {
                // Without a TablePay token, CompType is used as the host name and SerialPort as
                // the TCP port number. int.Parse throws if the port is not numeric.
                if (m_strctReq.TablePayTransactionToken == Guid.Empty)
                {
                    m_tcpClient = new TcpClient(m_strctReq.CompType, int.Parse(m_strctReq.SerialPort));
                }
                else
                {
                    if (TablePay.TablePayProcessorListener._terminalConnectionPool.ContainsKey(m_strctReq.TablePayTransactionToken))
                    {
                        m_tcpClient = TablePay.TablePayProcessorListener._terminalConnectionPool[m_strctReq.TablePayTransactionToken].TcpClient;
                    }
                    // A pooled connection is only reused, never opened here, so a missing or
                    // closed one fails the request.
                    if (m_tcpClient == null || !m_tcpClient.Connected)
                    {
                        throw new Exception("TablePay transaction token supplied, but connection not found or is closed");
                    }

                }
            }
        }

        internal string GetNextServiceRequestNumber()
        {
            // Pads to two digits, so 7 becomes "07". This method does not advance the counter.
            return Ingenico_ict250_TablePay.m_intServiceRequestNumber.ToString().PadLeft(2, '0');
        }

        /// <summary>
        /// Pads to three digits, so "5" becomes "SPSI_RC_005". Longer codes pass unchanged.
        /// </summary>
        internal string GetResponseCodeResourceName(string responseCode)
        {
            return String.Format("{0}{1}", RESPONSE_CODE_REFIX, responseCode.PadLeft(3, '0'));
        }

        /// <summary>
        /// Prefixes the ASCII bytes with a two-byte length, high byte first, on either byte order.
        /// For example, a 300-byte message starts with 0x01 0x2C. Only the low 16 bits of the count
        /// are kept, so lengths above 65535 wrap.
        /// </summary>
        internal byte[] MessageToByteArray(string message)
        {
            List<byte> data = Encoding.ASCII.GetBytes(message).ToList();
            byte[] size= BitConverter.GetBytes(data.Count);

            if (BitConverter.IsLittleEndian)
            {
                // Each insert goes to the front, so size[1] (the high byte) ends up ahead of
                // size[0].
                data.Insert(0, size[0]); data.Insert(0, size[1]);
            }
            else
            {
                // On big-endian hosts the low two bytes are size[2] and size[3], again placed high
                // byte first.
                data.Insert(0, size[3]); data.Insert(0, size[2]);
            }
            return data.ToArray();
        }

        #endregion //Implementation

    }
}
