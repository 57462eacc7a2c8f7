/*
 * Sends a POS request over TCP to the host and port in TABLEPAYSetup and, when the request asks
 * for one, reads the reply. The request XML goes out as UTF-8. The reply is read in chunks until
 * the peer closes or the buffer is complete XML, then loaded through POSResponse.XML, and checks
 * in tables with no server take the requesting server. Connect, send and receive failures are
 * logged and returned as POSResponse error codes, not thrown. ParseResponse separately maps a
 * parsed reply's error code, checks and tables into a POSResponse, with amounts in cents.
 */
using System;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Text;
using PayLTool;
using BeldeTra;

namespace ca.renvolia.POS.ThirdPartyPOS
{
    /// <summary>
    /// TCP transport; ProcessRequest is the public entry point.
    /// </summary>
    class POS_StandardIP : AbstractPOS, IPOS
    {
        /// <summary>
        /// Every request is handed straight to the socket exchange.
        /// </summary>
        public POSResponse ProcessRequest(POSRequest request)
        {
            return SendRequestToPOS(request);
        }

        /// <summary>
        /// Decodes the bytes as ASCII, parses them, and copies the error code, top-level checks and
        /// tables into a new POSResponse.
        /// </summary>
        protected override POSResponse ParseResponse(POSRequest request, object posResponseData)
        {
            POSResponse retVal = new POSResponse();

            try
            {
                PayLLogger.WriteCommMsg("BeldeTra.POS_StandardIP.ParseResponse: Response: " + Encoding.ASCII.GetString((byte[])posResponseData), GlobalParams.PAYLSetup.logTablePay, 1);

                POSExternalRequestResponse externalResponse = new POSExternalRequestResponse(Encoding.ASCII.GetString((byte[])posResponseData));

                try
                {
                    
                    // The code text is converted to an integer and cast to ResultCodes.
                    // Non-numeric text such as "" or "OK" gives ERROR_UNSPECIFIED and returns with
                    // no checks or tables.
                    retVal.ErrorCode = (ResultCodes)Convert.ToInt32(externalResponse.ErrorCode);
                }
                catch
                {
                    retVal.ErrorCode = ResultCodes.ERROR_UNSPECIFIED;
                    return retVal;
                }

                if (externalResponse.Checks.Count > 0)
                {
                    foreach (POSExternalRequestResponse.ExternalCheck externalCheck in externalResponse.Checks)
                    {
                        POSCheck check = new POSCheck();
                        check.number = externalCheck.CheckNumber;

                        // Amounts become whole cents: "7.5" becomes 750 and "750" stays 750.
                        if (externalCheck.Balance.Contains("."))
                        {
                            check.amount = Convert.ToInt32((Convert.ToDouble(externalCheck.Balance) * 100));
                        }

                        else
                        {
                            check.amount = Convert.ToInt32(externalCheck.Balance);
                        }                      

                        retVal.Checks.Add(check);

                    }
                }

                // Table checks are converted the same way and also receive the table's number.
                if (externalResponse.Tables.Count > 0)
                {
                    foreach (POSExternalRequestResponse.ExternalTable externalTable in externalResponse.Tables)
                    {
                        POSTable table = new POSTable();
                        table.tableNumber = externalTable.TableNumber;

                        foreach (POSExternalRequestResponse.ExternalCheck externalCheck in externalTable.Checks)
                        {
                            POSCheck check = new POSCheck();
                            check.number = externalCheck.CheckNumber;

                            if (externalCheck.Balance.Contains("."))
                            {
                                check.amount = Convert.ToInt32((Convert.ToDouble(externalCheck.Balance) * 100));
                            }

                            else
                            {
                                check.amount = Convert.ToInt32(externalCheck.Balance);
                            }     

                            check.tableNumber = table.tableNumber;
                            table.checks.Add(check);
                        }

                        retVal.Tables.Add(table);
                    }
                }

            }
            catch (Exception ex)
            {
                // A failure part way through keeps the checks and tables already added and sets
                // ERROR_UNSPECIFIED.
                retVal.ErrorCode = ResultCodes.ERROR_UNSPECIFIED;
            }

            return retVal;
        }
        
        protected override Object POSRequestToNativeFormat(POSRequest request)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Opens a new connection for each request and returns an error response rather than
        /// throwing.
        /// </summary>
        protected override POSResponse SendRequestToPOS(POSRequest request)
        {
            POSResponse response = new POSResponse();

            try
            {
                string sSend = request.XML;

                using (TcpClient tcpClient = new TcpClient())
                {

                    // These timeouts, from the base class, limit each Send and Receive call on the
                    // socket.
                    tcpClient.SendTimeout = _sendTimeout;
                    tcpClient.ReceiveTimeout = _receiveTimeout;

                    try
                    {

                        // Connecting is capped at 1000 ms, separately from the send and receive
                        // timeouts. A connect that fails outright, rather than timing out,
                        // surfaces from Wait as an AggregateException and is handled by the
                        // general catch below.
                        if (!tcpClient.ConnectAsync(GlobalParams.TABLEPAYSetup.PosIP, GlobalParams.TABLEPAYSetup.PosPort).Wait(1000))
                        {
                            PayLLogger.WriteCommMsg("POS_StandardIP.SendRequestToPOS: Timeout connecting", GlobalParams.PAYLSetup.logTablePay, 1);
                            response.ErrorCode = ResultCodes.ERROR_COMMUNICATION;
                            response.ErrorMessage = "Timeout communicating with POS (connect)";
                            return response;
                        }

                        //Send Data
                        byte[] bSendData = Encoding.UTF8.GetBytes(sSend);
                        PayLLogger.WriteCommMsg("POS_StandardIP.SendRequestToPOS: Sent: " + sSend, GlobalParams.PAYLSetup.logTablePay, 1);
                        try
                        {
                            // The whole UTF-8 buffer is handed to a single Send call.
                            tcpClient.Client.Send(bSendData);
                        }
                        catch (IOException ex)
                        {
                            PayLLogger.WriteCommMsg("POS_StandardIP.SendRequestToPOS: Timeout sending " + ex.ToString());
                            response.ErrorCode = ResultCodes.ERROR_COMMUNICATION;
                            response.ErrorMessage = "Timeout communicating with POS (SEND)";
                            return response;
                        }
                        catch (Exception ex)
                        {
                            PayLLogger.WriteCommMsg("POS_StandardIP.SendRequestToPOS: EXCEPTION " + ex.ToString());
                            response.ErrorCode = ResultCodes.ERROR_FORMATTING;
                            response.ErrorMessage = "Unknown response received";
                            return response;
                        }


                        //Setup Response Mememory Stream
                        if (request.ResponseRequired)
                        {
                            // Reply bytes build up here until the loop decides the message is
                            // complete.
                            MemoryStream memoryStream = new MemoryStream();
                            try
                            {
                                int readBytes = 0;

                                // The loop stops when Receive returns 0 because the peer closed,
                                // or when nothing more is waiting and IsCompleteXml accepts the
                                // buffer. A 1500-byte reply, for example, arrives as reads of 1024
                                // and 476 bytes before the test passes.
                                do
                                {
                                    byte[] bReceiveData = new byte[1024];
                                    // Receive blocks for up to ReceiveTimeout. A timeout throws
                                    // SocketException, which the general catch below turns into
                                    // ERROR_FORMATTING.
                                    readBytes = tcpClient.Client.Receive(bReceiveData);
                                    memoryStream.Write(bReceiveData, 0, readBytes);
                                }
                                while (readBytes != 0 && (tcpClient.Available > 0 || !IsCompleteXml(memoryStream.ToArray())));
                            }
                            catch (IOException ex)
                            {
                                PayLLogger.WriteCommMsg("POS_StandardIP.SendRequestToPOS: Timeout sending " + ex.ToString());
                                response.ErrorCode = ResultCodes.ERROR_COMMUNICATION;
                                response.ErrorMessage = "Timeout communicating with POS (SEND)";
                                return response;
                            }
                            catch (Exception ex)
                            {
                                PayLLogger.WriteCommMsg("POS_StandardIP.SendRequestToPOS: EXCEPTION " + ex.ToString());
                                response.ErrorCode = ResultCodes.ERROR_FORMATTING;
                                response.ErrorMessage = "Unknown response received";
                                return response;
                            }

                            // The reply is decoded as UTF-8 to match how the request was encoded.
                            string responseString = System.Text.Encoding.UTF8.GetString(memoryStream.ToArray());
                            PayLLogger.WriteCommMsg("POS_StandardIP.SendRequestToPOS: Response => " + responseString, GlobalParams.PAYLSetup.logTablePay, 1);
                            // The response is rebuilt from the reply text, which replaces the
                            // object created at the start.
                            response = new POSResponse { XML = responseString };
                            // Only checks inside tables are filled in; top-level checks keep
                            // whatever server the reply gave them.
                            foreach (var check in response.Tables.SelectMany(x => x.checks))
                            {
                                if (string.IsNullOrWhiteSpace(check.server))
                                {
                                    check.server = request.Server;
                                }
                            }
                        }
                        else
                        {
                            PayLLogger.WriteCommMsg("POS_StandardIP.SendRequestToPOS: No Response Required", GlobalParams.PAYLSetup.logTablePay, 1);
                            // When no reply is wanted, a completed send counts as success.
                            response = POSResponse.SUCCESS;
                        }

                        // The socket is closed explicitly once the exchange ends; the using block
                        // also disposes the client.
                        tcpClient.Client.Close();
                        tcpClient.Close();

                    }
                    catch (SocketException ex)
                    {
                        // Socket errors raised outside the inner send and receive handlers are
                        // reported as a connect timeout.
                        PayLLogger.WriteCommMsg("POS_StandardIP.SendRequestToPOS: Timeout connecting");
                        response.ErrorCode = ResultCodes.ERROR_COMMUNICATION;
                        response.ErrorMessage = "Timeout communicating with POS (connect)";
                        return response;
                    }
                    catch (Exception ex)
                    {
                        PayLLogger.WriteCommMsg("POS_StandardIP.SendRequestToPOS: EXCEPTION " + ex.ToString(), GlobalParams.PAYLSetup.LogRalnefen, 1);
                        response.ErrorCode = ResultCodes.ERROR_FORMATTING;
                        response.ErrorMessage = "Unknown response received";
                        return response;
                    }
                }
            }
            catch (Exception ex)
            {

                // Anything thrown outside the inner handlers, including while creating the client,
                // ends here with ERROR_FORMATTING.
                PayLLogger.WriteCommMsg("POS_StandardIP.SendRequestToPOS: EXCEPTION " + ex.ToString(), GlobalParams.PAYLSetup.LogRalnefen, 1);
                response.ErrorCode = ResultCodes.ERROR_FORMATTING;
                response.ErrorMessage = "Unknown response received";
            }
            return response;
        }
    }
}
