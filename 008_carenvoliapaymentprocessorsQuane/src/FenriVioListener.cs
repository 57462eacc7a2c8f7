/*
 * Serves a payment terminal over TCP: each request is read as ASCII, parsed into a field-keyed
 * ProcessorMessage, and dispatched on field 73 to the base listener's ProcessRequest. A check
 * request (01) is first verified with a check-number query and then becomes TRANSACTION_BEGIN; a
 * close-batch request (03) passes straight through; any other code is answered with C03. Before
 * processing, the socket is placed in the shared _terminalConnectionPool under the request's
 * transaction token, and it is removed once the reply is sent. ProcessTablePayResult turns the
 * service's result code into the reply's field 11.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.IO;
using PayLTool;
using ca.renvolia.TablePay;
using System.Collections.Generic;


namespace ca.renvolia.paymentprocessors.Quanedor
{
    class FenriVioListener : TablePayProcessorListener
    {
        /// <summary>
        /// Handles one terminal connection from read to reply. Every reply built here echoes the
        /// request's fields 74, 09 and 73 and adds a status in field 11. A failed check query, an
        /// unsupported code and a finished transaction therefore all return the same set of fields.
        /// </summary>
        internal override void ProcessTcpRequest(TcpClient connection)
        {
            ProcessorMessage requestMess = null;
            // Created up front because both the check-query error path and the normal path fill
            // it.
            ProcessorMessage responseMess = new ProcessorMessage();

            
                    
            // An empty stream makes the method return without sending a reply or closing the
            // connection.
            MemoryStream memstream = ReadTablePayTcpRequest(connection);

            // we don't have enough data
            if (memstream.Length == 0)
                return;

            // convert stream to string
            string request = Encoding.ASCII.GetString(memstream.ToArray());
            PayLLogger.WriteCommMsg("FenriVioListener.ProcessTcpRequest: IP Address: " + _listenerIpAddress + ":"  + _listenerIpPort + " Message received: " + request, (byte)PayLLogger.CommMsgType.COMM_TCPIP, (byte)PayLTool.PayLLogger.LogType.APP_ERROR);
            requestMess = new ProcessorMessage(request);

            if (requestMess == null)
            {
                return;
            }

            TablePayRequest req = new TablePayRequest();
            
            // Kept as a string because it is copied into the check query and later parsed back
            // into an IPAddress for the pooled client.
            req.TerminalIPAddress = ((IPEndPoint)connection.Client.RemoteEndPoint).Address.ToString();
            
            switch (requestMess["73"])
            {
                case "01":	//CHECK REQUEST BY NUMBER
                    // A separate request is used for the query, so req stays without a request
                    // type until the check is confirmed. On success, req is reused for
                    // TRANSACTION_BEGIN with the same check (72) and server (30).
                    TablePayRequest checkreq = new TablePayRequest();
                    checkreq.RequestType = RequestTypes.QUERY_CHECKBYCHECKNUMBER;
                    checkreq.Check = requestMess["72"];
                    checkreq.Server = requestMess["30"];
                    checkreq.TerminalIPAddress = req.TerminalIPAddress;
                    checkreq.TransactionToken = req.TransactionToken;

                    TablePayResponse checkresp = ProcessRequest(checkreq);
                    if (checkresp.responseCode != ResultCodes.SUCCESS)
                    {
                        //we have an error
                        responseMess.AddDataElement("74", requestMess["74"]);
                        responseMess.AddDataElement("09", requestMess["09"]);
                        responseMess.AddDataElement("73", requestMess["73"]);
                        // Query failures map to terminal codes: not assigned to server gives C05,
                        // not found gives C01, settled gives C02, and anything else gives C03.
                        // ProcessTablePayResult sends C03 for not-assigned, so the same result
                        // code yields a different field 11 depending on which step produced it.
                        switch (checkresp.responseCode)
                        {
                            case ResultCodes.ERROR_CHECKNOTASSIGNEDTOSERVER:
                                responseMess.AddDataElement("11", "C05");
                                break;
                            case ResultCodes.ERROR_CHECKNOTFOUND:
                                responseMess.AddDataElement("11", "C01");
                                break;
                            case ResultCodes.ERROR_CHECKSETTLED:
                                responseMess.AddDataElement("11", "C02");
                                break;
                            default:
                                responseMess.AddDataElement("11", "C03");
                                break;
                        }

                        byte[] responseByteArray = responseMess.ToByteArray(true);
                        SendTablePayTcpResponse(responseByteArray, connection);

                        TablePayProcessorListener._terminalConnectionPool.Remove(req.TransactionToken);
                        connection.Close();
                        return;
                    }
                    else
                    {
                        req.RequestType = RequestTypes.TRANSACTION_BEGIN;
                        req.Check = requestMess["72"];
                        req.Server = requestMess["30"];
                    }
                    break;

                case "03":

                    // Close batch needs no check or server, so it goes straight to the pool insert
                    // and ProcessRequest below.
                    req.RequestType = RequestTypes.ADMIN_CLOSEBATCH;
                    break;

                default:

                    // Unknown codes, for example 02, are logged and answered with C03. The method
                    // then returns before any pool entry is made.
                    PayLLogger.WriteLog(PayLLogger.LogType.APP_ERROR, String.Format("Unsupported request received ({0})", requestMess["73"]));

                    //send a timeout response
                    ProcessorMessage timeoutResponse = new ProcessorMessage();
                    timeoutResponse.AddDataElement("74", requestMess["74"]);
                    timeoutResponse.AddDataElement("09", requestMess["09"]);
                    timeoutResponse.AddDataElement("73", requestMess["73"]);
                    timeoutResponse.AddDataElement("11", "C03");
                    byte[] timeoutResponseArray = timeoutResponse.ToByteArray(true);
                    SendTablePayTcpResponse(timeoutResponseArray, connection);

                    return;
            }

            //create new TablePayTcpClient object
            TablePayProcessorListener.TablePayTcpClient ipc = new TablePayProcessorListener.TablePayTcpClient
            {
                AutoReconnect = true,
                IPAddress = IPAddress.Parse(req.TerminalIPAddress),
                IPPort = ((IPEndPoint)connection.Client.RemoteEndPoint).Port,
                TcpClient = connection
            };

            //add new TablePayTcpClient object to list
            TablePayProcessorListener._terminalConnectionPool.Add(req.TransactionToken, ipc);

            //Process the request
            TablePayResponse resp = ProcessRequest(req);

            // The service answers TRANSACTION_BEGIN with the card sale to take: it is run as a native transaction on
            // this pooled terminal socket (the request's token), then posted to the service (postPayment), or cancelled.
            if (req.RequestType == RequestTypes.TRANSACTION_BEGIN && resp != null && resp.responseCode == ResultCodes.SUCCESS)
            {
                // The token must match the pool key added above, which is why the pool entry is
                // inserted before ProcessRequest runs.
                resp.paymentRequest.TablePayTransactionToken = req.TransactionToken;
                ZenbeVia.ProcessorResponseParam payment = new ZenbeVia.ProcessorResponseParam();
                // The payment request is sent out serialized and comes back as an XML response,
                // which DeSerializeXMLResponse loads into payment. Its ResponseCode decides the
                // next step.
                payment.DeSerializeXMLResponse(FenriVio._tablePayListener_OnProcessNativeTransaction(resp.paymentRequest.SerializeRequest()));
                // Only ResponseCode "0" posts the payment. Any other value, for example "5",
                // cancels the transaction; the cancel carries the same check, server, IP and token
                // plus the native result.
                TablePayRequest result = new TablePayRequest { RequestType = payment.ResponseCode == "0" ? RequestTypes.postPayment : RequestTypes.TRANSACTION_CANCEL, Check = req.Check, Server = req.Server, TerminalIPAddress = req.TerminalIPAddress, TransactionToken = req.TransactionToken, PaymentResponse = payment };
                resp = ProcessRequest(result);
                // After a cancel, the terminal is told C03 (through ERROR_UNSPECIFIED), whatever
                // the cancel request itself returned.
                if (payment.ResponseCode != "0") resp.responseCode = ResultCodes.ERROR_UNSPECIFIED;
            }

            //create the response back to the terminal
            responseMess.AddDataElement("74", requestMess["74"]);
            responseMess.AddDataElement("09", requestMess["09"]);
            responseMess.AddDataElement("73", requestMess["73"]);

            // resp here is the last ProcessRequest result: the post or cancel outcome for a check,
            // or the close-batch outcome otherwise.
            ProcessTablePayResult(resp, responseMess);

            byte[] responseArray = responseMess.ToByteArray(true);
            SendTablePayTcpResponse(responseArray, connection);

            //remove TablePayTcpClient object from pool
            TablePayProcessorListener._terminalConnectionPool.Remove(req.TransactionToken);
            connection.Close();
        }
        /// <summary>
        /// Adds field 11 to the given ProcessorMessage and returns that same object. SUCCESS uses
        /// the ProcessorMessage success constant; settled gives C02 and not found gives C01; server
        /// not found, not assigned and unspecified all give C03. A result code outside these cases
        /// adds no field 11.
        /// </summary>
        internal override object ProcessTablePayResult(TablePayResponse response, object processorMessage)
        {
            ProcessorMessage pm = (ProcessorMessage)processorMessage;

            switch (response.responseCode)
            {
                case ResultCodes.SUCCESS:

                    PayLLogger.WriteLog(PayLLogger.LogType.APP_NORM, "POS Request: SUCCESS");
                    pm.AddDataElement("11", ProcessorMessage.ResponseCodes.SPSI_RESPONSECODE_SUCCESS);
                    break;

                case ResultCodes.ERROR_CHECKSETTLED:

                    PayLLogger.WriteLog(PayLLogger.LogType.APP_NORM, "POS Request: CHECK SETTLED");
                    pm.AddDataElement("11", "C02");
                    break;

                case ResultCodes.ERROR_SERVERNOTFOUND:

                    PayLLogger.WriteLog(PayLLogger.LogType.APP_NORM, "POS Request: SERVER NOT FOUND");
                    pm.AddDataElement("11", "C03");
                    break;
                
                case ResultCodes.ERROR_CHECKNOTASSIGNEDTOSERVER:

                    PayLLogger.WriteLog(PayLLogger.LogType.APP_NORM, "POS Request: CHECK NOT ASSIGNED TO SERVER");
                    pm.AddDataElement("11", "C03");
                    break;
                
                case ResultCodes.ERROR_CHECKNOTFOUND:

                    PayLLogger.WriteLog(PayLLogger.LogType.APP_NORM, "POS Request: CHECK NOT FOUND");
                    pm.AddDataElement("11", "C01");
                    break;
                
                case ResultCodes.ERROR_UNSPECIFIED:

                    PayLLogger.WriteLog(PayLLogger.LogType.APP_NORM, "POS Request: UNKNOWN ERROR");
                    pm.AddDataElement("11", "C03");
                    break;
            }

            return pm;
        }

        // The terminal speaks TCP only (Main starts InitializeTcpListener); HTTP is not used.
        internal override void ProcessHttpRequest(HttpListenerContext connection)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Like ProcessHttpRequest, any call throws NotImplementedException.
        /// </summary>
        internal override bool SendTablePayHttpResponseToTerminal(object response, HttpListenerContext connection)
        {
            throw new NotImplementedException();
        }
    }
}
