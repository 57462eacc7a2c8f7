/*
 * Serves terminal requests that arrive over TCP as ASCII text framed by a two-byte big-endian
 * length. ProcessTcpRequest reads one message through ReadProcessorRequest and ReceiveExactly and
 * passes the text to the event handler. It then writes the handler's reply back with the same
 * framing and closes the connection. The HTTP and result-processing overrides of
 * TablePayProcessorListener throw NotImplementedException.
 */
using Move5000;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Timers;
using ca.renvolia.TablePay;
using ca.renvolia.POS;
using PayLTool;
using System.Security.Cryptography;
namespace ca.renvolia.paymentprocessors.Fendazo
{
    /// <summary>
    /// Bridges a terminal's TCP request to whichever handler subscribes to
    /// OnProcessFendazoTablePayRequest; only the TCP path is implemented here.
    /// </summary>
    internal class FendazoConnector_Local : TablePayProcessorListener
    {
        #region declarations
        public delegate string ProcessFendazoTablePayRequest(string jsonData);

        public event ProcessFendazoTablePayRequest OnProcessFendazoTablePayRequest;

        /// <summary>
        /// Without a subscriber this throws; ProcessTcpRequest's catch logs it, and the terminal
        /// receives no reply.
        /// </summary>
        internal virtual string RaiseProcessFendazoTablePayRequest(string jsonData)
        {
            if (OnProcessFendazoTablePayRequest != null) return OnProcessFendazoTablePayRequest(jsonData);
            else throw new NotImplementedException("Processor must subscribe to FendazoConnector_Local.OnProcessFendazoTablePayRequest");
        }
        #endregion

        internal override void ProcessHttpRequest(HttpListenerContext connection)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// A failed read yields null, which is still passed to the handler; any exception is logged
        /// instead of propagating.
        /// </summary>
        internal override void ProcessTcpRequest(TcpClient connection)
        {
            try
            {
                var request = ReadProcessorRequest(connection);
                var response = RaiseProcessFendazoTablePayRequest(request);

                //put a 2 byte header on the response
                List<byte> response_bytes = Encoding.ASCII.GetBytes(response).ToList();
                // The count is cast to short and its bytes reversed, giving a big-endian prefix on
                // a little-endian host: a 300-byte response gives [0x2C, 0x01], reversed to [0x01,
                // 0x2C].
                var responsesize = BitConverter.GetBytes((short)response_bytes.Count).Reverse().ToArray();
                response_bytes.Insert(0, responsesize[0]);
                response_bytes.Insert(1, responsesize[1]);

                // The logged text includes the two header bytes decoded as ASCII.
                PayLLogger.WriteCommMsg("RESPONSE TO TERMINAL => " + Encoding.ASCII.GetString(response_bytes.ToArray()));
                connection.Client.Send(response_bytes.ToArray());

                connection.Close();
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, ex);
            }
        }

        internal void PostPayment(GetTableResponse request, string terminalIpAddress)
        {
        }

        internal override object ProcessTablePayResult(TablePayResponse response, object processorRequest)
        {
            throw new NotImplementedException();
        }

        private String ReadProcessorRequest(TcpClient connection)
        {
            try
            {
                MemoryStream dataStream = new MemoryStream();
                var headerData = new byte[2];
                // Returns null when the peer closes before the header or body is complete; any
                // exception also yields null.
                if (!ReceiveExactly(connection.Client, headerData)) return null;
                // Reversing the header before BitConverter reads it makes [0x01, 0x2C] mean 300 on
                // a little-endian host. A length of 0 gives an empty body and an empty string.
                var dataSize = new byte[BitConverter.ToUInt16(headerData.Reverse().ToArray(), 0)];
                if (!ReceiveExactly(connection.Client, dataSize)) return null;
                dataStream.Write(dataSize, 0, dataSize.Length);

                PayLLogger.WriteCommMsg("REQUEST FROM TERMINAL => " + Encoding.ASCII.GetString(dataStream.ToArray()));
                return Encoding.ASCII.GetString(dataStream.ToArray());
            }
            catch (Exception)
            {
            }

            return null;
        }

        /// <summary>
        /// Loops because one Receive may return fewer bytes than asked for. A return of 0 means the
        /// peer closed, so it reports false; a zero-length buffer returns true without reading.
        /// </summary>
        private static bool ReceiveExactly(Socket socket, byte[] buffer)
        {
            int offset = 0;
            while (offset < buffer.Length)
            {
                int read = socket.Receive(buffer, offset, buffer.Length - offset, SocketFlags.None);
                if (read <= 0) return false;
                offset += read;
            }
            return true;
        }

        private void ReadProcessorPaymentResult(SslStream stream)
        {
            throw new NotImplementedException();
        }

        internal override bool SendTablePayHttpResponseToTerminal(object response, HttpListenerContext connection)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Turns each POSTable of a successful response into a GetTablesResponse.Table carrying
        /// only its name. When success is false or there are no tables, an empty list is sent, with
        /// no length prefix.
        /// </summary>
        private void SendTablePayDetailToTerminal(TcpClient connection, FendazoTablePayRequest request, TablePayRequest tablePayRequest, TablePayResponse tablePayResponse)
        {
            var getTable = new GetTablesResponse();
            if (tablePayResponse.success == true && tablePayResponse.tables.Count > 0)
            {
                foreach (POSTable t in tablePayResponse.tables)
                {
                    var fendazotable = new GetTablesResponse.Table();
                    fendazotable.TableName = t.tableName;
                    foreach (POSCheck c in t.checks)
                    {
                    }
                    getTable.Tables.Add(fendazotable);
                }
            }

            PayLLogger.WriteLog(PayLLogger.LogType.FILE, "RESPONSE TO TERMINAL => " + getTable.JSONData);
            connection.Client.Send(Encoding.ASCII.GetBytes(getTable.JSONData));
        }

        /// <summary>
        /// Accepts a server certificate only when SslStream reports no policy errors.
        /// </summary>
        private static bool VerifyServerCertificate(object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors sslPolicyErrors)
        {
            return sslPolicyErrors == SslPolicyErrors.None;
        }

        private static byte[] GetCertificateResource(string filename)
        {
            throw new NotImplementedException();
        }

    }
}
