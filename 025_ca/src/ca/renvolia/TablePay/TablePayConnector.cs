using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Data;
using System.Linq;

using System.Text;
using System.Xml;
using System.Xml.Serialization;

using PayLTool;
using Newtonsoft.Json;

namespace ca.renvolia.TablePay
{
    class TablePayConnector
    {
        internal int intPOSTimeout = 30000;

        /// <summary>
        /// With waitForResponse false, success means only that the bytes were handed to the socket.
        /// Connect errors, timeouts and any other exception end in
        /// RESPONSE_FAIL_NOCOMMUNICATIONWITHSERVICE through the catch.
        /// </summary>
        internal TablePayResponse SendTablePayRequestToService(TablePayRequest request, bool waitForResponse = false)
        {
            try
            {
                using (TcpClient client = new TcpClient())
                {
                    client.Connect(_tablePayHostIpAddress, _tablePayHostPort);

                    // Set after Connect, so the 30000 ms limit governs Send and Receive, not the
                    // connect attempt.
                    client.SendTimeout = intPOSTimeout;
                    client.ReceiveTimeout = intPOSTimeout;

                    // Forced on before request.Xml is read, so the caller's request object is left
                    // with both flags set.
                    request.AutoSettleToZero = true;
                    request.SendTransactionCompleteNotification = true;

                    byte[] messageReceived = Encoding.UTF8.GetBytes(request.Xml);

                    PayLLogger.WriteCommMsg("TablePayRequest sent to Service => " + request.Xml);

                    client.Client.Send(messageReceived);

                    if (!waitForResponse)
                    {
                        PayLLogger.WriteCommMsg("No response required from service");
                        return TablePayResponse.RESPONSE_SUCCESS;
                    }

                    MemoryStream dataStream = new MemoryStream();

                    int receiveSize = 0;

                    //reads the data (with retry), reconstructs it and converts it to a string
                    bool messageReceivedComplete = false;
                    string cloudRequest = String.Empty;

                    // Each pass appends up to 8196 bytes and re-decodes the whole buffer, so a
                    // UTF-8 character split across reads still decodes. The loop stops when the
                    // text ends with the closing tag or when Receive returns 0 because the service
                    // closed.
                    do
                    {
                        byte[] dataSize = new byte[8196];

                        receiveSize = client.Client.Receive(dataSize);
                        dataStream.Write(dataSize, 0, receiveSize);

                        cloudRequest = Encoding.UTF8.GetString(dataStream.ToArray()); ;
                        messageReceivedComplete = cloudRequest.EndsWith(String.Format("</{0}>", "TablePayResponse"));
                    }
                    while (!messageReceivedComplete && receiveSize > 0);

                    // Text holding only the opening tag is still parsed, even if the connection
                    // closed before the closing tag arrived.
                    if (dataStream.Length > 0)
                    {
                        if (cloudRequest.Contains(String.Format("<{0}", "TablePayResponse")))
                        {
                            PayLLogger.WriteCommMsg("TablePayResponse received from Service => " + cloudRequest);
                            return new TablePayResponse(cloudRequest);
                        }
                        else
                        {
                            PayLLogger.WriteCommMsg("Unknown response received from Service => " + cloudRequest);
                            return TablePayResponse.RESPONSE_FAIL;
                        }
                    }
                    else
                    {
                        PayLLogger.WriteCommMsg("No response from Service => " + cloudRequest);
                        return TablePayResponse.RESPONSE_FAIL;
                    }
                }
            }
            catch (Exception)
            {
                return TablePayResponse.RESPONSE_FAIL_NOCOMMUNICATIONWITHSERVICE;
            }
        }

        /// <summary>
        /// Static, so changing the host or port redirects every TablePayConnector in the process.
        /// </summary>
        internal static IPAddress _tablePayHostIpAddress = IPAddress.Parse("127.0.0.1");
        internal static int _tablePayHostPort = 32000;
    }
}
