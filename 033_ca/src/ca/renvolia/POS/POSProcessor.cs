/*
 * Routes one POS request to the connector picked by the configured interface type and sub-type,
 * and returns that connector's response. ProcessRequest builds the connector from global TABLEPAY
 * settings, applies the shared SSL flag and a logging hook, then sends the request. Afterwards it
 * runs type-specific follow-up: it logs failure stats for POS_JalsaLixPOS, or runs a delayed
 * close-check pass for POSitouch payment posts. POSConnectProcessor_OnAnnounceLogging turns
 * connector log events into PayLLogger entries. Unknown interface types get an ERROR_FORMATTING
 * response, and any exception gives POSResponse.FAIL.
 */
using System;
using ca.renvolia.POS.ThirdPartyPOS;
using PayLTool;

namespace ca.renvolia.POS
{
    internal static class POSProcessor
    {
        /// <summary>
        /// Configured InterfaceType values handled by the switch below, next to the literal cases.
        /// </summary>
        private const string POS_STANDARDIP = "PTREE";
        private const string POS_STANDARDFILEDROP = "PT_STD_FD";

        internal static POSResponse ProcessRequest(POSRequest request)
        {
            try
            {
                // Every branch of the switch either assigns this or returns early, so it is never
                // null past the switch.
                IPOS pPOS = null;
                // Set only by the plain "POSITOUCH" type; POSCONNECT with a POSITOUCH sub-type
                // leaves it false and sends payments through the connector.
                bool isPOSitouch = false;

                // Load the proper POS Connection object
                switch (BeldeTra.GlobalParams.TABLEPAYSetup.InterfaceType)
                {
                    case "NCC":
                        // This may be redundent if we go with the POSitouch interface, but keeping just in case.
                        PayLLogger.WriteCommMsg("Connecting to NCC Tableside");
                        pPOS = new ThirdPartyPOS.POS_NCCTableside();
                        break;
                    case "MAITRED":
                        PayLLogger.WriteCommMsg("Connecting to Maitre'D");
                        pPOS = new ThirdPartyPOS.POS_MaitreD();
                        break;
                    case "PIXEL":
                        PayLLogger.WriteCommMsg(string.Format("Connecting to Pixel: {0}:{1}", BeldeTra.GlobalParams.TABLEPAYSetup.PosIP, BeldeTra.GlobalParams.TABLEPAYSetup.PosPort));
                        // This connector also gets the named log handler here, so with
                        // POS_LOG_NATIVE_RESPONSES set its messages may be written twice, once
                        // through each handler.
                        pPOS = new POS_JalsaLixLORVIRIX(BeldeTra.GlobalParams.TABLEPAYSetup.PosIP, BeldeTra.GlobalParams.TABLEPAYSetup.PosPort, BeldeTra.GlobalParams.PAYLSetup.logTablePay);
                        ((POS_JalsaLixLORVIRIX)pPOS).OnAnnounceLogging += new AbstractPOS.AnnounceLogging(
                            POSConnectProcessor_OnAnnounceLogging
                        );
                        break;
                    case "JALSALIX":
                        PayLLogger.WriteCommMsg(string.Format("Connecting to POSConnect: {0}:{1}", BeldeTra.GlobalParams.TABLEPAYSetup.POSConnect_IPAddress, BeldeTra.GlobalParams.TABLEPAYSetup.POSConnect_Port));
                        pPOS = new ThirdPartyPOS.POS_RenvoliaPOSConnect(BeldeTra.GlobalParams.TABLEPAYSetup.POSConnect_IPAddress, BeldeTra.GlobalParams.TABLEPAYSetup.POSConnect_Port, BeldeTra.GlobalParams.PAYLSetup.logTablePay);
                        break;
                    case "POSITOUCH":
                        PayLLogger.WriteCommMsg("Connecting to POSitouch");
                        isPOSitouch = true;
                        pPOS = new POS_POSitouch();
                        // These settings are static on POS_POSitouch, so they also govern the
                        // second instance created in the close-check step below.
                        POS_POSitouch.UpdateOrder.AutoReprintCheckCopies = BeldeTra.GlobalParams.TABLEPAYSetup.POSReprintNumberOfReceipts;
                        ((AbstractPOS)pPOS).AutoCloseCompletedChecks = BeldeTra.GlobalParams.TABLEPAYSetup.POSAutoCloseCompletedChecks;
                        POS_POSitouch.OpenChecksRequestPath = BeldeTra.GlobalParams.TABLEPAYSetup.POSCheckQueryRequestPath;
                        POS_POSitouch.OpenChecksResponsePath = BeldeTra.GlobalParams.TABLEPAYSetup.POSCheckQueryResponsePath;
                        POS_POSitouch.OrderRequestPath = BeldeTra.GlobalParams.TABLEPAYSetup.POSOrderRequestPath;
                        POS_POSitouch.OrderResponsePath = BeldeTra.GlobalParams.TABLEPAYSetup.POSOrderResponsePath;
                        break;
                    case "INGENICO":
                        // For Ingenico, a PIXEL sub-type uses the POSConnect address and port
                        // rather than PosIP/PosPort; any other sub-type uses the Ingenico
                        // connector with the message type.
                        switch (BeldeTra.GlobalParams.TABLEPAYSetup.InterfaceType_SubType)
                        {
                            case "PIXEL":
                                pPOS = new ThirdPartyPOS.POS_RenvoliaPOSConnect(BeldeTra.GlobalParams.TABLEPAYSetup.POSConnect_IPAddress, BeldeTra.GlobalParams.TABLEPAYSetup.POSConnect_Port, BeldeTra.GlobalParams.PAYLSetup.logTablePay);
                                break;
                            default:
                                pPOS = new ThirdPartyPOS.POS_IngenicoPAT(BeldeTra.GlobalParams.TABLEPAYSetup.InterfaceMessageType);
                                break;
                        }
                        break;
                    case "POSCONNECT":
                        // PIXEL and POSITOUCH sub-types build the same connector; any other
                        // sub-type is rejected here before a connector exists.
                        switch (BeldeTra.GlobalParams.TABLEPAYSetup.InterfaceType_SubType)
                        {
                            case "PIXEL":
                                pPOS = new ThirdPartyPOS.POS_RenvoliaPOSConnect(BeldeTra.GlobalParams.TABLEPAYSetup.POSConnect_IPAddress, BeldeTra.GlobalParams.TABLEPAYSetup.POSConnect_Port, BeldeTra.GlobalParams.PAYLSetup.logTablePay);
                                break;
                            case "POSITOUCH":
                                pPOS = new ThirdPartyPOS.POS_RenvoliaPOSConnect(BeldeTra.GlobalParams.TABLEPAYSetup.POSConnect_IPAddress, BeldeTra.GlobalParams.TABLEPAYSetup.POSConnect_Port, BeldeTra.GlobalParams.PAYLSetup.logTablePay);
                                break;
                            default:
                                PayLLogger.WriteLog(PayLLogger.LogType.ProcessLog, string.Format("Unknown POS Interface: {0}/{1}", BeldeTra.GlobalParams.TABLEPAYSetup.InterfaceType, BeldeTra.GlobalParams.TABLEPAYSetup.InterfaceType_SubType));
                                POSResponse resp1 = new POSResponse();
                                resp1.ErrorCode = ResultCodes.ERROR_FORMATTING;
                                resp1.ErrorMessage = "Unknown POS Interface";
                                return resp1;
                        }
                        break;
                    case POS_STANDARDIP:
                        pPOS = new POS_StandardIP();
                        break;
                    case POS_STANDARDFILEDROP:
                        pPOS = new POS_StandardFileDrop();
                        break;
                    default:
                        PayLLogger.WriteLog(PayLLogger.LogType.ProcessLog, "Unknown POS Interface: " + BeldeTra.GlobalParams.TABLEPAYSetup.InterfaceType);
                        POSResponse resp = new POSResponse();
                        resp.ErrorCode = ResultCodes.ERROR_FORMATTING;
                        resp.ErrorMessage = "Unknown POS Interface";
                        return resp;
                }

                // SSL Config moved to the general interface so that it applies to everything
                ((AbstractPOS)pPOS).EnableSSL = BeldeTra.GlobalParams.TABLEPAYSetup.POSConnector_EnableSSL;

                ((AbstractPOS)pPOS).OnAnnounceLogging += delegate(AbstractPOS.LogType logType, string message) {
                    if (BeldeTra.GlobalParams.POS_LOG_NATIVE_RESPONSES)
                        PayLLogger.WriteLog((PayLLogger.LogType)logType, message);
                };
                POSResponse response = null;

                // Under POSitouch a request that already carries payments is not sent through
                // ProcessRequest at all: the close-check step further down acts on it, and the
                // answer is a plain success (as POSConnect answers the same request).
                if (isPOSitouch && request.PaymentResponseCollection.Count > 0)
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.CommLog, "Cash payment(s), will close check");
                    // The close-check step acts only on PostPaymentToPOS, so a POSitouch request
                    // carrying payments under any other code gets this empty response and nothing
                    // is sent.
                    response = new POSResponse();
                }
                else
                    response = pPOS.ProcessRequest(request);

                if (pPOS is POS_JalsaLixPOS)
                {
                    // Accumulate Stats
                    if (POS_JalsaLixPOS.CONNECT_FAIL_COUNT > 0)
                    {
                        PayLLogger.WriteLog(PayLLogger.LogType.ProcessLog, "Connect Failures: " + POS_JalsaLixPOS.CONNECT_FAIL_COUNT.ToString());
                    }
                    foreach (Exception oEx in ((POS_JalsaLixPOS)pPOS).Exceptions)
                    {
                        PayLLogger.WriteLog(PayLLogger.LogType.ProcessLog, "Exception: " + oEx.ToString());
                    }
                }
                // Checks getting paid with cash only will not automatically close?
                // So we query the table again and check for a close, then request a close if it hasnt closed...
                else if (pPOS is POS_POSitouch && request.TransactionCode == POSRequest.TransactionCodes.PostPaymentToPOS)
                {
                    string server = request.Server;
                    string check = request.Check;
                    PayLLogger.WriteLog(PayLLogger.LogType.CommLog, string.Format("POSitouch, checking to close check {0} for server {1}", request.Check, server));
                    // pPOS now points to this new instance, so the IDisposable check below applies
                    // to it rather than to the connector that handled the request.
                    pPOS = new POS_POSitouch();
                    ((POS_POSitouch)pPOS).OnAnnounceLogging += new AbstractPOS.AnnounceLogging(POSConnectProcessor_OnAnnounceLogging);
                    // Note: POS queries are done in ExecuteProcessRequest and the results dont 
                    // appear available immediately. As such we allow extra time.
                    System.Threading.Thread.Sleep(1500);
                    ((POS_POSitouch)pPOS).CloseTableIfPaidInFull(server, check, request.PaymentResponseCollection);
                    ((POS_POSitouch)pPOS).OnAnnounceLogging -= new AbstractPOS.AnnounceLogging(POSConnectProcessor_OnAnnounceLogging);
                }
                // Response is null only if the connector's ProcessRequest returned null; in that
                // case null is returned to the caller unlogged.
                if (response != null)
                    PayLLogger.WriteLog(PayLLogger.LogType.CommLog, string.Format("Received response: {0}", response.ErrorCode.ToString()));
                if (pPOS is POS_POSitouch)
                    ((POS_POSitouch)pPOS).OnAnnounceLogging += new AbstractPOS.AnnounceLogging(POSConnectProcessor_OnAnnounceLogging);

                // Only connectors implementing IDisposable are released; the others are simply
                // dropped.
                if (pPOS is IDisposable)
                    ((IDisposable)pPOS).Dispose();

                return response;
            }
            catch (Exception)
            {
                // Any exception, including cast failures and connector errors, is swallowed
                // without logging and reported as the shared FAIL response.
                return POSResponse.FAIL;
            }
        }

        /// <summary>
        /// Receives AbstractPOS log events and forwards them to PayLLogger; LogType values not
        /// listed below are dropped.
        /// </summary>
        private static void POSConnectProcessor_OnAnnounceLogging(AbstractPOS.LogType logType, string message)
        {
            switch (logType)
            {
                case AbstractPOS.LogType.CommLog:
                    // Formatting with "{0}" passes the message through unchanged, except that a
                    // null message becomes an empty string.
                    PayLLogger.WriteLog(
                       PayLLogger.LogType.CommLog,
                       string.Format("{0}", message)
                        );
                    break;
                case AbstractPOS.LogType.ErrorLog:
                    // Errors are written to the communication log rather than a separate error
                    // log.
                    PayLLogger.WriteLog(
                       PayLLogger.LogType.CommLog,
                       string.Format("{0}", message)
                        );
                    break;
                case AbstractPOS.LogType.DebugLog:
                    // Debug messages go to the trace log, e.g. a DebugLog event lands under
                    // PayLLogger.LogType.TraceLog.
                    PayLLogger.WriteLog(
                       PayLLogger.LogType.TraceLog,
                       string.Format("{0}", message)
                        );
                    break;
            }
        }
    }
}
