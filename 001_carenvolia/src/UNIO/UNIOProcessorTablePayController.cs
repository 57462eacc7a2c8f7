/*
 * Runs a table-side payment conversation between payment terminals, each identified by its IP
 * address, and a point-of-sale back end. Terminal traffic arrives either through
 * ProcessMessageFromTerminal, which sends its replies through the OnSendUnioMessageToTerminal
 * event, or through ProcessRequestFromTerminal, which returns a reply message. Each terminal's
 * progress is held in a TablePayRequestBuilder stored in _requestBuilders by IP and created by
 * StartRequest. In the screen-driven flow, App_ProcessRequest reads the terminal's answer and
 * moves the builder's CurrentRequestAction, and App_ProcessNextRequiredTablePayBuilderAction then
 * queries the POS and builds the next screen. POS calls go through events raised by the Raise
 * methods, seven of which throw when nothing is subscribed, so the host must subscribe before
 * traffic starts; gift cards use a direct TCP exchange. Money is kept as integer cents and divided
 * by 100 only for display.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.IO;
using System.Security;
using System.Text;
using System.Xml;
using System.Net.Sockets;
using ZenbeVia;
using System.Globalization;
using TablePayStrings = ca.renvolia.paymentprocessors.Clover.External.BeldeTra.UNIO.LocalApps.TablePay.__APP_TablePayStrings;
using TablePayStrings_FR = ca.renvolia.paymentprocessors.Clover.External.BeldeTra.UNIO.LocalApps.TablePay.__APP_TablePayStrings_FR;
using TablePayResources = ca.renvolia.paymentprocessors.Clover.External.BeldeTra.UNIO.LocalApps.TablePay.__APP_TablePayResources;
using TablePayResources_FR = ca.renvolia.paymentprocessors.Clover.External.BeldeTra.UNIO.LocalApps.TablePay.__APP_TablePayResources_FR;


namespace ca.renvolia.UNIO
{
    internal class UNIOProcessorTablePayController : UNIOBase
    {
        #region Constants

        /// <summary>
        /// Compared as an exact, case-sensitive string against the AppId of an incoming Application
        /// service request in ProcessMessageFromTerminal, and written onto every reply built by
        /// App_ProcessRequest, so the terminal and this class must use the same textual form of the
        /// id for the app flow to start.
        /// </summary>
        internal const string __APP_ID = "47BD6E6A-484C-46EC-A7FF-075FA90D9FD8";
        /// <summary>
        /// These class and package names are copied into a reply's ExecuteRequest when the Payment
        /// step hands control to another app on the terminal. With USE_OMNI_BRIDGE set,
        /// credit/debit uses the CREDITDEBIT class and gift card scanning uses the SCAN class of
        /// the bridge package. Without it, credit/debit goes to the __APP_PAYMENT class and package
        /// and gets no serialized payment request.
        /// </summary>
        internal const string __APP_PAYMENT_CLASS_ID = "ca.renvolia.paswt.MainActivity";
        internal const string __APP_PAYMENT_PACKAGE_ID = "ca.renvolia.paswt";
        internal const string __APP_PAYMENTOMNIBRIDGE_CLASS_ID = "ca.renvolia.omnibridge.MainActivity";
        internal const string __APP_PAYMENTOMNIBRIDGE_CLASS_ID_CREDITDEBIT = "ca.renvolia.omnibridge.CreditDebitTransactionActivity";
        internal const string __APP_PAYMENTOMNIBRIDGE_CLASS_ID_SCAN = "ca.renvolia.omnibridge.BarcodeScanningActivity";
        internal const string __APP_PAYMENTOMNIBRIDGE_PACKAGE_ID = "ca.renvolia.omnibridge";
        internal const string __APP_UTILITY_SCAN_CLASS_ID = "ca.renvolia.omnibridge.MainActivity";
        internal const string __APP_UTILITY_PACKAGE_ID = "ca.renvolia.omnibridge";
        internal const bool ENABLE_TIP_ON_GIFTCARD = false;
        /// <summary>
        /// The terminal echoes input tags back, and they are matched in two ways.
        /// ProcessInputResponse switches on InputRequest.InputValueTag, and App_ProcessRequest
        /// upper-cases each FormResults key before comparing, so a field sent as serverNumber still
        /// fills the server slot. They must stay constants because they are used as case labels.
        /// </summary>
        private const string INPUTTAG_CHECKNUMBER = "CHECKNUMBER";
        private const string INPUTTAG_SERVERNUMBER = "SERVERNUMBER";
        private const string INPUTTAG_TABLENUMBER = "TABLENUMBER";
        private const string INPUTTAG_GIFTCARDNUMBER = "GIFTCARDNUMBER";
        /// <summary>
        /// Menu tags decide routing in ProcessRequestFromTerminal: a MenuSelection carrying any of
        /// these four tags goes to ProcessRequest_TablePay, and any other tag goes to
        /// ProcessRequest_MenuResponse. MENUTAG_PAYMENTMETHOD is also the FormResults key that
        /// carries the chosen payment method in the app flow's PaymentMethod step.
        /// </summary>
        private const string MENUTAG_CHECKLIST = "CHECKLIST";
        private const string MENUTAG_PAYMENTMETHOD = "PAYMENTMETHOD";
        private const string MENUTAG_TABLEORCHECK = "TABLEORCHECK";
        private const string MENUTAG_TABLELIST = "TABLELIST";

        /// <summary>
        /// Static and writable, so every controller instance shares it. It decides how the Payment
        /// step launches a card payment. It also decides how App_ProcessPaymentResponse_CreditDebit
        /// reads the result: one serialized transactionresult entry, or separate form keys. It must
        /// therefore hold the same value from launching a payment until its answer arrives.
        /// </summary>
        internal static bool USE_OMNI_BRIDGE = true;
        /// <summary>
        /// Used as the fallback language in StartRequest and as each builder's initial language.
        /// Only a language equal to fr, ignoring case, switches screens to the _FR strings and
        /// resources; every other value uses the English ones.
        /// </summary>
        internal static string DEFAULT_LANGUAGE = "en";

        #endregion Constants

        #region Events

        /// <summary>
        /// The request delegates are synchronous. A handler receives a TablePayRequest and must
        /// return the POS answer, and the calling step blocks until it does. The RequestType inside
        /// the request, not the delegate used, tells the handler what is being asked.
        /// </summary>
        public delegate ca.renvolia.TablePay.TablePayResponse RequestChecksByServer(ca.renvolia.TablePay.TablePayRequest message);

        public delegate ca.renvolia.TablePay.TablePayResponse RequestChecksByTable(ca.renvolia.TablePay.TablePayRequest message);

        public delegate ca.renvolia.TablePay.TablePayResponse RequestTablePayQuery(ca.renvolia.TablePay.TablePayRequest message);

        public delegate ca.renvolia.TablePay.TablePayResponse RequestTablesByServer(ca.renvolia.TablePay.TablePayRequest message);

        /// <summary>
        /// Handlers of the void delegates get only the terminal's IP address string, which is also
        /// the key under which _requestBuilders holds that terminal's conversation.
        /// </summary>
        public delegate void ResetUNIOTerminalConnection(string ipAddress);

        /// <summary>
        /// responseRequired is passed to the handler unchanged; every call site in this class
        /// passes true, either explicitly or through the default parameter.
        /// </summary>
        public delegate ca.renvolia.TablePay.TablePayResponse SendTablePayTransactionRequest(ca.renvolia.TablePay.TablePayRequest message, bool responseRequired);

        /// <summary>
        /// waitForResponse is passed to the handler unchanged. ProcessMessageFromTerminal and
        /// ProcessRequest_PostPayment send with false, and ProcessGeneralPOSQuery relies on the
        /// default of true.
        /// </summary>
        public delegate void SendUnioMessageToTerminal(UNIOMessage message, bool waitForResponse);

        public delegate void TransactionCancelled(string ipAddress);

        /// <summary>
        /// Raised when the UNIO terminal connection need to be reset
        /// </summary>
        public event UNIOProcessorTablePayController.ResetUNIOTerminalConnection OnResetUNIOTerminalConnection;

        /// <summary>
        /// Raises the UNIO terminal connection reset.
        /// </summary>
        /// <param name="ipAddress">The I p address.</param>
        internal virtual void RaiseResetUNIOTerminalConnection(string ipAddress)
        {
            // Unlike the other Raise methods, a missing subscriber is not an error here: the reset
            // is simply skipped and the caller carries on.
            if (OnResetUNIOTerminalConnection != null)
            {
                OnResetUNIOTerminalConnection(ipAddress);
            }
        }

        /// <summary>
        /// Raised when transaction was cancelled on the Terminal.
        /// </summary>
        public event UNIOProcessorTablePayController.TransactionCancelled OnTransactionCancelled;

        /// <summary>
        /// Raises the transaction cancelled.
        /// </summary>
        /// <param name="ipAddress">The I p address.</param>
        /// <exception cref="System.NotImplementedException">Processor must subscribe to UnioProcessorTablePayController.TransactionCancelled</exception>
        internal virtual void RaiseTransactionCancelled(string ipAddress)
        {
            // Throws when nothing is subscribed. CancelRequest removes the terminal's builder
            // before calling this, so the conversation is already gone by the time the exception
            // propagates to the caller.
            if (OnTransactionCancelled != null)
            {
                OnTransactionCancelled(ipAddress);
            }
            else
            {
                throw new NotImplementedException("Processor must subscribe to UnioProcessorTablePayController.TransactionCancelled");
            }
        }

        /// <summary>
        /// Request to send a UNIO Message to a terminal
        /// </summary>
        public event UNIOProcessorTablePayController.SendUnioMessageToTerminal OnSendUnioMessageToTerminal;

        /// <summary>
        /// Raises to send UNIO message to terminal.
        /// </summary>
        /// <param name="message">The message.</param>
        /// <exception cref="System.NotImplementedException">Processor must subscribe to UnioProcessorTablePayController.SendUnioMessageToTerminal</exception>
        internal virtual void RaiseSendUnioMessageToTerminal(UNIOMessage message, bool waitForResponse = true)
        {
            // Throws NotImplementedException with no subscriber. ProcessMessageFromTerminal has no
            // catch, so the exception reaches its caller. Calls reached through
            // ProcessRequestFromTerminal are caught there and become an ERROR reply instead.
            if (OnSendUnioMessageToTerminal != null)
            {
                OnSendUnioMessageToTerminal(message, waitForResponse);
            }
            else
            {
                throw new NotImplementedException("Processor must subscribe to UnioProcessorTablePayController.SendUnioMessageToTerminal");
            }
        }

        /// <summary>
        /// Carries the requests that begin, post, clear or read transactions on the POS.
        /// TRANSACTION_BEGIN, postPayment, QUEUE_CLEARQUEUE and queryReceipt all pass through this
        /// one event, so the handler has to branch on RequestType.
        /// </summary>
        public event UNIOProcessorTablePayController.SendTablePayTransactionRequest OnSendTablePayTransactionRequest;

        /// <summary>
        /// Raises the send table pay transaction request.
        /// </summary>
        /// <param name="message">The message.</param>
        /// <returns></returns>
        /// <exception cref="System.NotImplementedException">Processor must subscribe to UnioProcessorTablePayController.OnSendTablePayTransactionRequest</exception>
        internal virtual TablePay.TablePayResponse RaiseSendTablePayTransactionRequest(ca.renvolia.TablePay.TablePayRequest message, bool responseRequired = true)
        {
            if (OnSendTablePayTransactionRequest != null)
            {
                // Every caller uses the returned response at once (paymentRequest, responseCode,
                // receipts, tables), so a handler is expected to return an object rather than
                // null.
                return OnSendTablePayTransactionRequest(message, responseRequired);
            }
            else
            {
                throw new NotImplementedException("Processor must subscribe to UnioProcessorTablePayController.OnSendTablePayTransactionRequest");
            }
        }

        /// <summary>
        /// Raised when the status of tables is requested by server
        /// </summary>
        public event UNIOProcessorTablePayController.RequestTablesByServer OnRequestTablesByServer;

        /// <summary>
        /// Raises the request tables by server.
        /// </summary>
        /// <param name="message">The message.</param>
        /// <returns></returns>
        /// <exception cref="System.NotImplementedException">
        /// Processor must subscribe to UnioProcessorTablePayController.RequestTablesByServer
        /// </exception>
        internal virtual TablePay.TablePayResponse RaiseRequestTablesByServer(ca.renvolia.TablePay.TablePayRequest message)
        {
            if (OnRequestTablesByServer != null)
            {
                return OnRequestTablesByServer(message);
            }
            else
            {
                throw new NotImplementedException("Processor must subscribe to UnioProcessorTablePayController.RequestTablesByServer");
            }
        }

        /// <summary>
        /// Raised when checks are requested by server
        /// </summary>
        public event UNIOProcessorTablePayController.RequestChecksByServer OnRequestChecksByServer;

        /// <summary>
        /// Raises the request checks by server..
        /// </summary>
        /// <param name="message">The message.</param>
        /// <returns></returns>
        /// <exception cref="System.NotImplementedException">
        /// Processor must subscribe to UnioProcessorTablePayController.RequestChecksByServer
        /// </exception>
        internal virtual TablePay.TablePayResponse RaiseRequestChecksByServer(ca.renvolia.TablePay.TablePayRequest message)
        {
            if (OnRequestChecksByServer != null)
            {
                return OnRequestChecksByServer(message);
            }
            else
            {
                throw new NotImplementedException("Processor must subscribe to UnioProcessorTablePayController.RequestChecksByServer");
            }
        }

        /// <summary>
        /// Raised when checks are requestsed by table
        /// </summary>
        public event UNIOProcessorTablePayController.RequestChecksByTable OnRequestChecksByTable;

        /// <summary>
        /// Raises the request checks by table.
        /// </summary>
        /// <param name="message">The message.</param>
        /// <returns></returns>
        /// <exception cref="System.NotImplementedException">
        /// Processor must subscribe to UnioProcessorTablePayController.RequestChecksByTable
        /// </exception>
        internal virtual TablePay.TablePayResponse RaiseRequestChecksByTable(ca.renvolia.TablePay.TablePayRequest message)
        {
            // This single lookup serves both flows. App_ProcessNextRequiredTablePayBuilderAction
            // sends QUERY_TABLESBYSERVERNUMBER with whatever server, table and check are known.
            // ProcessNextRequiredTablePayBuilderAction sends QUERY_TABLESBYSERVERNUMBER for the
            // table menu and QUERY_CHECKSBYTABLENUMBER for the check menu.
            if (OnRequestChecksByTable != null)
            {
                return OnRequestChecksByTable(message);
            }
            else
            {
                throw new NotImplementedException("Processor must subscribe to UnioProcessorTablePayController.RequestChecksByTable");
            }
        }

        /// <summary>
        /// When the processor must take some type of action against the POS full table pay protocol
        /// </summary>
        public event UNIOProcessorTablePayController.RequestTablePayQuery OnTablePayQuery;

        /// <summary>
        /// Raises the table pay query.
        /// </summary>
        /// <param name="message">The message.</param>
        /// <returns></returns>
        /// <exception cref="System.NotImplementedException">
        /// Processor must subscribe to UnioProcessorTablePayController.RaiseTablePayQuery
        /// </exception>
        internal virtual TablePay.TablePayResponse RaiseTablePayQuery(ca.renvolia.TablePay.TablePayRequest message)
        {
            // Used for TRANSACTION_SPLITCHECK, TRANSACTION_CANCEL and queryReceipt requests. As
            // with the other Raise methods here, a missing subscriber throws instead of returning
            // an empty answer.
            if (OnTablePayQuery != null)
            {
                return OnTablePayQuery(message);
            }
            else
            {
                throw new NotImplementedException("Processor must subscribe to UnioProcessorTablePayController.RaiseTablePayQuery");
            }
        }
        #endregion events

        #region Private member fields

        /// <summary>
        /// Holds one conversation per terminal, keyed by terminal IP. StartRequest replaces any
        /// existing entry. The cancel, reset, failed-post and nothing-left-to-pay paths remove the
        /// entry, so the next message from that terminal finds either a fresh builder or none.
        /// </summary>
        private Dictionary<string, TablePayRequestBuilder> _requestBuilders = new Dictionary<string, TablePayRequestBuilder>();
        /// <summary>
        /// When true, the $RECEIPTPROMPT placeholder in the cash payment layout is replaced with an
        /// empty string, so the cash screen carries no receipt question and the
        /// PRINTCUSTOMERRECEIPT field is normally absent, which App_ProcessPaymentResponse_Cash
        /// treats as print.
        /// </summary>
        private bool _autoPrintCashReceipt = false;
        /// <summary>
        /// These flags are read live by the Require and Enter properties, which only
        /// ProcessNextRequiredTablePayBuilderAction consults. With this default, the server number
        /// is typed in. The table is picked from a menu because SelectTableByEntry is absent, and
        /// the check is picked from a menu because SelectCheckByEntry is absent.
        /// </summary>
        private ca.renvolia.TablePay.TablePaySupportedFeatures _tablePayRuntimeConfiguration = ca.renvolia.TablePay.TablePaySupportedFeatures.RequireServerEntry |
                                                                                                 ca.renvolia.TablePay.TablePaySupportedFeatures.RequireTableNumberEntry |
                                                                                                 ca.renvolia.TablePay.TablePaySupportedFeatures.SelectTableByList |
                                                                                                 ca.renvolia.TablePay.TablePaySupportedFeatures.SelectCheckByList;
        /// <summary>
        /// Prompt flags shape the server/table/check input screen and the configuration replies.
        /// The server row appears only when _enableServerPrompt is true, yet the Server
        /// configuration flag is always sent. The Table and Check flags are sent only when their
        /// prompts are enabled.
        /// </summary>
        private bool _enableServerPrompt = true;
        private bool _enableTablePrompt = false;
        private bool _enableCheckPrompt = false;
        /// <summary>
        /// These flags decide which items appear on the payment method menu. For a refund, meaning
        /// a negative AmountToPay, only credit/debit can appear whatever the cash and gift card
        /// flags say. Both configuration replies advertise CreditDebit and Cash unconditionally.
        /// </summary>
        private bool _paymentTypeEnabled_Cash = true;
        private bool _paymentTypeEnabled_CreditDebit = true;
        private bool _paymentTypeEnabled_GiftCard = false;
        /// <summary>
        /// Chooses between the payment method layouts with and without a receipt option, but only
        /// for an unsplit, non-refund check; split checks and refunds each have their own layout.
        /// </summary>
        private bool _enablePOSReceipts = false;
        /// <summary>
        /// When true, a POS answer with exactly one table skips the table menu. An answer with a
        /// single check on a single table skips the check menu and goes straight to the payment
        /// method screen.
        /// </summary>
        private bool _expressPrompts = false;
        /// <summary>
        /// Adds a ForceTipPrompt extra when launching a non-refund credit/debit payment; refunds
        /// never carry it.
        /// </summary>
        private bool _forceTipPrompt = false;
        #endregion Private member fields

        #region Propreties

        public bool AutoPrintCashReceipt
        {
            get
            {
                return _autoPrintCashReceipt;
            }
            set
            {
                _autoPrintCashReceipt = value;
            }

        }

        /// <summary>
        /// Cancels the request by terminal and task id
        /// </summary>
        /// <param name="terminalIpAddress"></param>
        /// <param name="taskId"></param>
        public void CancelRequest(string terminalIpAddress, Guid taskId)
        {
            // The builder is removed before the cancellation event fires, so a handler that looks
            // the terminal up finds nothing. The event is raised even when no builder existed, and
            // it throws if nothing is subscribed.
            if (_requestBuilders.ContainsKey(terminalIpAddress))
            {
                _requestBuilders.Remove(terminalIpAddress);
            }
            RaiseTransactionCancelled(terminalIpAddress);
        }

        /// <summary>
        /// Remove the Request from the builder list
        /// </summary>
        /// <param name="terminalIpAddress"></param>
        /// <param name="taskId"></param>
        public void CompleteRequest(string terminalIpAddress, Guid taskId)
        {
            // Removes the conversation quietly. Unlike CancelRequest, it raises no event and sends
            // nothing to the POS; a terminal without a builder is simply left as it is.
            if (_requestBuilders.ContainsKey(terminalIpAddress))
            {
                _requestBuilders.Remove(terminalIpAddress);
            }
        }

        public bool EnableServerPrompt
        {
            get
            {
                return _enableServerPrompt;
            }
            set
            {
                _enableServerPrompt = value;
            }
        }

        public bool EnablePOSReceipts
        {
            get
            {
                return _enablePOSReceipts;
            }
            set
            {
                _enablePOSReceipts = value;
            }
        }

        public bool EnableTablePrompt
        {
            get
            {
                return _enableTablePrompt;
            }
            set
            {
                _enableTablePrompt = value;
            }
        }

        public bool EnableCheckPrompt
        {
            get
            {
                return _enableCheckPrompt;
            }
            set
            {
                _enableCheckPrompt = value;
            }
        }

        public bool EnterTableNumberById
        {
            get
            {
                // Each of these getters reads the current flag set on every call, so assigning
                // TablePayRuntimeConfiguration changes the next prompt of a running conversation
                // without restarting it.
                return _tablePayRuntimeConfiguration.HasFlag(TablePay.TablePaySupportedFeatures.SelectTableByEntry);
            }
        }

        public bool EnterTableNumberByMenu
        {
            get
            {
                return _tablePayRuntimeConfiguration.HasFlag(TablePay.TablePaySupportedFeatures.SelectTableByList);
            }
        }

        public bool EnterCheckNumberById
        {
            get
            {
                return _tablePayRuntimeConfiguration.HasFlag(TablePay.TablePaySupportedFeatures.SelectCheckByEntry);
            }
        }

        public bool EnterCheckNumberByMenu
        {
            get
            {
                return _tablePayRuntimeConfiguration.HasFlag(TablePay.TablePaySupportedFeatures.SelectCheckByList);
            }
        }

        public bool EnablePaymentType_CreditDebit
        {
            get
            {
                return _paymentTypeEnabled_CreditDebit;
            }
            set
            {
                _paymentTypeEnabled_CreditDebit = value;
            }
        }

        public bool EnablePaymentType_Cash
        {
            get
            {
                return _paymentTypeEnabled_Cash;
            }
            set
            {
                _paymentTypeEnabled_Cash = value;
            }
        }

        public bool EnablePaymentType_GiftCard
        {
            get
            {
                return _paymentTypeEnabled_GiftCard;
            }
            set
            {
                _paymentTypeEnabled_GiftCard = value;
            }
        }

        public bool ExpressPrompts
        {
            get
            {
                return _expressPrompts;
            }
            set
            {
                _expressPrompts = value;
            }
        }

        public bool ForceTipPrompt
        {
            get
            {
                return _forceTipPrompt;
            }
            set
            {
                _forceTipPrompt = value;
            }
        }

        public bool RequireInputCheckNumber
        {
            get
            {
                return _tablePayRuntimeConfiguration.HasFlag(TablePay.TablePaySupportedFeatures.RequireCheckNumberEntry);
            }
        }

        public bool RequireInputServerNumber
        {
            get
            {
                return _tablePayRuntimeConfiguration.HasFlag(TablePay.TablePaySupportedFeatures.RequireServerEntry);
            }
        }

        public bool RequireInputTableNumber
        {
            get
            {
                return _tablePayRuntimeConfiguration.HasFlag(TablePay.TablePaySupportedFeatures.RequireTableNumberEntry);
            }
        }

        /// <summary>
        /// Appends the check count and table total to each table menu entry. Example: table 12 with
        /// 2 checks and tableTotal 4550 is listed as 12 (2/ 45.50) in the app flow's table menu.
        /// </summary>
        public bool ShowTableDetail
        {
            get
            {
                return _showTableDetail;
            }
            set
            {
                _showTableDetail = value;
            }
        }

        /// <summary>
        /// Shows the table name instead of its number as menu text. The item value is still
        /// tableNumber in both table menus, so the selection the terminal sends back is the number
        /// either way.
        /// </summary>
        public bool ShowTableNames
        {
            get
            {
                return _showTableNames;
            }
            set
            {
                _showTableNames = value;
            }
        }

        private bool _showTableDetail = false;
        private bool _showTableNames = false;



        /// <summary>
        /// Replaces the whole flag set at once. There is no per-flag setter, so callers combine the
        /// TablePaySupportedFeatures values themselves before assigning.
        /// </summary>
        public ca.renvolia.TablePay.TablePaySupportedFeatures TablePayRuntimeConfiguration
        {
            get
            {
                return _tablePayRuntimeConfiguration;
            }
            set
            {
                _tablePayRuntimeConfiguration = value;
            }
        }

        #endregion Propreties

        #region Public methods

        /// <summary>
        /// Processes the UNIOMessage received from Terminal
        /// </summary>
        /// <param name="message">The message.</param>
        public void ProcessMessageFromTerminal(UNIOMessageBase message)
        {
            // Push-style entry point: nothing is returned, and any reply goes out through
            // RaiseSendUnioMessageToTerminal. The service-request block and the UNIOMessage block
            // are tested independently, so a message of neither type is ignored.
            TablePayRequestBuilder builder = null;

            #region Start Table Pay from terminal or process input request responses

            if (message is UNIOServiceRequest)
            {
                UNIOServiceRequest srvReq = (UNIOServiceRequest)message;
                switch (srvReq.ServiceType)
                {
                    case UNIOServiceRequest.ServiceTypes.Application:
                        // Only the Application service whose AppId text matches __APP_ID starts
                        // the app flow; other app ids reach the break with no reply sent.
                        if (srvReq.AppId.ToString() == __APP_ID)
                        {
                            #region Start Request

                            // StartRequest discards any earlier conversation for this terminal.
                            // The next action is then computed with a null request, which skips
                            // the POS lookup. The resulting screen is sent without waiting for a
                            // response.
                            StartRequest(message.TerminalIPAddress, message.TerminalIPPort, Guid.NewGuid(), DEFAULT_LANGUAGE);
                            builder = GetBuilderByTerminalIp(message.TerminalIPAddress);
                            var response = new UNIOMessage()
                            {
                                AppId = srvReq.AppId,
                                TerminalIPAddress = srvReq.TerminalIPAddress,
                                TerminalIPPort = srvReq.TerminalIPPort

                            };
                            App_ProcessNextRequiredTablePayBuilderAction(builder, null, ref response);
                            RaiseSendUnioMessageToTerminal(response, false);

                            #endregion Start Request
                        }
                        break;
                    case UNIOServiceRequest.ServiceTypes.TablePay:
                        switch (srvReq.ServiceRequestType_TablePay)
                        {
                            case UNIOServiceRequest.ServiceRequestTypes_TablePay.StartTransaction:
                                // The terminal connection is reset before the new builder is
                                // created. Server, table and check from the terminal are copied
                                // only when they contain non-whitespace text. No screen is sent
                                // from this branch.
                                RaiseResetUNIOTerminalConnection(srvReq.TerminalIPAddress);

                                #region Start Request

                                StartRequest(message.TerminalIPAddress, message.TerminalIPPort, Guid.NewGuid(), DEFAULT_LANGUAGE);
                                builder = GetBuilderByTerminalIp(message.TerminalIPAddress);
                                builder.TerminalSerialNumber = message.TerminalSerialNumber;
                                #region Set optional inputs

                                // Blank or whitespace values are ignored, so the builder's
                                // TablePayRequest keeps its initial values for those fields.
                                if (!string.IsNullOrWhiteSpace(srvReq.TablePayTransactionParameters.Check))
                                {
                                    builder.TablePayRequest.Check = srvReq.TablePayTransactionParameters.Check;
                                }
                                if (!string.IsNullOrWhiteSpace(srvReq.TablePayTransactionParameters.Server))
                                {
                                    builder.TablePayRequest.Server = srvReq.TablePayTransactionParameters.Server;
                                }
                                if (!string.IsNullOrWhiteSpace(srvReq.TablePayTransactionParameters.Table))
                                {
                                    builder.TablePayRequest.Table = srvReq.TablePayTransactionParameters.Table;
                                }

                                #endregion Set optional inputs

                                #endregion Start Request

                                break;
                        }
                        break;
                    case UNIOServiceRequest.ServiceTypes.Configuration:
                        #region Send Configuration

                        // The configuration message always carries TablePayEnabled, CreditDebit,
                        // Cash and Server, plus Table and Check when their prompts are enabled.
                        // Example: EnableTablePrompt true and EnableCheckPrompt false give
                        // TablePayEnabled|CreditDebit|Cash|Server|Table.
                        var configuration = new UNIOMessage()
                        {
                            Action = UNIOMessage.ACTIONTYPES.CONFIGURATION,
                            TerminalIPAddress = srvReq.TerminalIPAddress
                        };

                        configuration.TransactionRequest.ConfigurationFlags |= UNIOMessage.TransactionDetail.TablePayConfigurationFlags.TablePayEnabled;
                        configuration.TransactionRequest.ConfigurationFlags |= UNIOMessage.TransactionDetail.TablePayConfigurationFlags.CreditDebit;
                        configuration.TransactionRequest.ConfigurationFlags |= UNIOMessage.TransactionDetail.TablePayConfigurationFlags.Cash;

                        configuration.TransactionRequest.ConfigurationFlags |= UNIOMessage.TransactionDetail.TablePayConfigurationFlags.Server;
                        if (this.EnableTablePrompt)
                        {
                            configuration.TransactionRequest.ConfigurationFlags |= UNIOMessage.TransactionDetail.TablePayConfigurationFlags.Table;
                        }

                        if (this.EnableCheckPrompt)
                        {
                            configuration.TransactionRequest.ConfigurationFlags |= UNIOMessage.TransactionDetail.TablePayConfigurationFlags.Check;
                        }

                        //Pause before sending the configuration to the terminal
                        Thread.Sleep(1000);
                        // Sent without waiting for a reply; the Thread.Sleep just before it blocks
                        // the calling thread for one second first.
                        RaiseSendUnioMessageToTerminal(configuration, false);

                        #endregion Send Configuration
                        break;
                }
            }
            #endregion Throw out initialization requests

            if (message is UNIOMessage)
            {
                UNIOMessage unioMessage = (UNIOMessage)message;
                switch (unioMessage.Action)
                {
                    // Receipt requests are answered straight from the POS by
                    // ProcessGeneralPOSQuery and never touch a builder, so they work even with no
                    // conversation running.
                    case UNIOMessage.ACTIONTYPES.PrintReceipt:
                    case UNIOMessage.ACTIONTYPES.GetReceipt:
                        ProcessGeneralPOSQuery(unioMessage);
                        break;
                    default:
                        // The remaining actions assume a conversation exists for this terminal;
                        // GetBuilderByTerminalIp returns null when none does.
                        builder = GetBuilderByTerminalIp(message.TerminalIPAddress);
                        if (unioMessage.ResultType == UNIOMessage.ResultTypes.CANCEL)
                        {

                            // Order matters here. The queue-clear request reuses the builder's
                            // TablePayRequest, so it must be sent before CancelRequest removes the
                            // builder. The terminal connection is reset last.
                            builder.TablePayRequest.RequestType = TablePay.RequestTypes.QUEUE_CLEARQUEUE;
                            RaiseSendTablePayTransactionRequest(builder.TablePayRequest, true);

                            CancelRequest(unioMessage.TerminalIPAddress, unioMessage.TaskId);
                            builder = null;

                            RaiseResetUNIOTerminalConnection(unioMessage.TerminalIPAddress);
                        }
                        else
                        {
                            // On this push path, InputResponse and MenuSelection only store the
                            // answer into the builder; no next screen is computed or sent here.
                            // CancelTablePayTrans ends the conversation and returns at once.
                            switch (unioMessage.Action)
                            {
                                default:
                                    break;
                                case UNIOMessage.ACTIONTYPES.PaymentResponse:
                                    break;
                                case UNIOMessage.ACTIONTYPES.CancelTablePayTrans:
                                    CancelRequest(message.TerminalIPAddress, unioMessage.TaskId);
                                    return;
                                case UNIOMessage.ACTIONTYPES.InputResponse:
                                    ProcessInputResponse(unioMessage, builder);
                                    break;
                                case UNIOMessage.ACTIONTYPES.MenuSelection:
                                    ProcessMenuSelection(unioMessage, builder);
                                    break;
                            }
                        }
                        break;
                }
            }
        }


        /// <summary>
        /// Processes the request from terminal.
        /// </summary>
        /// <param name="unioRequest">The unio request.</param>
        /// <returns></returns>
        public UNIOMessage ProcessRequestFromTerminal(UNIOMessageBase unioRequest)
        {
            // The reply starts with the caller's address and port, so even an ERROR result set by
            // the catch below goes back to the right terminal.
            UNIOMessage unioResponse = new UNIOMessage()
            {
                TerminalIPAddress = unioRequest.TerminalIPAddress,
                TerminalIPPort = unioRequest.TerminalIPPort
            };

            try
            {
                if (unioRequest is UNIOMessage)
                {
                    // Messages flagged IsAppRequestResponse belong to the screen-driven app flow
                    // and are handled wholly by App_ProcessRequest. All other UNIOMessages are
                    // dispatched by action to the terminal-driven handlers below.
                    if (((UNIOMessage)unioRequest).IsAppRequestResponse)
                    {
                        unioResponse.AppId = ((UNIOMessage)unioRequest).AppId;

                        App_ProcessRequest((UNIOMessage)unioRequest, ref unioResponse);
                    }
                    else
                    {
                        switch (((UNIOMessage)unioRequest).Action)
                        {
                            case UNIOMessage.ACTIONTYPES.StartAppServiceRequest:
                                // Starts a new conversation and builds its first screen. Because
                                // the request's action is StartAppServiceRequest,
                                // App_ProcessNextRequiredTablePayBuilderAction skips the POS
                                // lookup on this call.
                                StartRequest(((UNIOMessage)unioRequest).TerminalIPAddress, ((UNIOMessage)unioRequest).TerminalIPPort, Guid.NewGuid(), DEFAULT_LANGUAGE);
                                unioResponse.AppId = ((UNIOMessage)unioRequest).AppId;
                                App_ProcessNextRequiredTablePayBuilderAction(GetBuilderByTerminalIp(((UNIOMessage)unioRequest).TerminalIPAddress), (UNIOMessage)unioRequest, ref unioResponse);
                                break;
                            case UNIOMessage.ACTIONTYPES.CancelTablePayTrans:
                                ProcessRequest_CancelTablePayPayment((UNIOMessage)unioRequest, ref unioResponse);
                                break;
                            case UNIOMessage.ACTIONTYPES.PaymentResponse:
                                ProcessRequest_PostPayment((UNIOMessage)unioRequest, ref unioResponse);
                                break;
                            case UNIOMessage.ACTIONTYPES.InputResponse:
                                ProcessRequest_InputResponse((UNIOMessage)unioRequest, ref unioResponse);
                                break;
                            case UNIOMessage.ACTIONTYPES.MenuSelection:
                                // Table list, check list, payment method and table-or-check menus
                                // feed the builder through ProcessRequest_TablePay. Any other menu
                                // only has an effect when it was cancelled.
                                if (((UNIOMessage)unioRequest).MenuRequest.MenuTypeTag == MENUTAG_TABLELIST ||
                                    ((UNIOMessage)unioRequest).MenuRequest.MenuTypeTag == MENUTAG_CHECKLIST ||
                                    ((UNIOMessage)unioRequest).MenuRequest.MenuTypeTag == MENUTAG_PAYMENTMETHOD ||
                                    ((UNIOMessage)unioRequest).MenuRequest.MenuTypeTag == MENUTAG_TABLEORCHECK)
                                {
                                    ProcessRequest_TablePay(unioRequest, ref unioResponse);
                                }
                                else
                                {
                                    ProcessRequest_MenuResponse((UNIOMessage)unioRequest, ref unioResponse);
                                }
                                break;
                            case UNIOMessage.ACTIONTYPES.SplitPayment:
                                ProcessRequest_SplitPayment((UNIOMessage)unioRequest, ref unioResponse);
                                break;
                            case UNIOMessage.ACTIONTYPES.GetReceipt:
                                // The action is set before the handler runs, so the reply keeps
                                // GetReceipt whether a receipt is found, none is found, or an
                                // exception turns the result into ERROR.
                                unioResponse.Action = UNIOMessage.ACTIONTYPES.GetReceipt;
                                ProcessRequest_GetReceipt((UNIOMessage)unioRequest, ref unioResponse);
                                break;
                            default:
                                // Unrecognised actions get an INVALID result naming the action in
                                // ResponseValue rather than an exception.
                                unioResponse.ResultType = UNIOMessage.ResultTypes.INVALID;
                                unioResponse.ResponseValue = string.Format("Unknown Action Type {0}", ((UNIOMessage)unioRequest).Action.ToString());
                                break;
                        }
                    }
                }

                if (unioRequest is UNIOServiceRequest)
                {
                    switch ((((UNIOServiceRequest)unioRequest)).ServiceType)
                    {
                        case UNIOServiceRequest.ServiceTypes.TablePay:
                            ProcessRequest_TablePay(unioRequest, ref unioResponse);
                            break;
                        case UNIOServiceRequest.ServiceTypes.Configuration:
                            // Same flag set as the push configuration in
                            // ProcessMessageFromTerminal, but returned directly with an OK result
                            // and without the one-second pause.
                            unioResponse.Action = UNIOMessage.ACTIONTYPES.CONFIGURATION;
                            unioResponse.ResultType = UNIOMessage.ResultTypes.OK;
                            unioResponse.TransactionRequest.ConfigurationFlags |= UNIOMessage.TransactionDetail.TablePayConfigurationFlags.TablePayEnabled;
                            unioResponse.TransactionRequest.ConfigurationFlags |= UNIOMessage.TransactionDetail.TablePayConfigurationFlags.CreditDebit;
                            unioResponse.TransactionRequest.ConfigurationFlags |= UNIOMessage.TransactionDetail.TablePayConfigurationFlags.Cash;
                            unioResponse.TransactionRequest.ConfigurationFlags |= UNIOMessage.TransactionDetail.TablePayConfigurationFlags.Server;
                            if (this.EnableTablePrompt)
                            {
                                unioResponse.TransactionRequest.ConfigurationFlags |= UNIOMessage.TransactionDetail.TablePayConfigurationFlags.Table;
                            }

                            if (this.EnableCheckPrompt)
                            {
                                unioResponse.TransactionRequest.ConfigurationFlags |= UNIOMessage.TransactionDetail.TablePayConfigurationFlags.Check;
                            }
                            break;
                    }
                }


            }
            catch (Exception)
            {
                // Any exception from a handler or event subscriber becomes an ERROR reply. Changes
                // already made to the builder before the failure are kept, so the next message
                // continues from that partial state.
                unioResponse.ResultType = UNIOMessage.ResultTypes.ERROR;
            }
            return unioResponse;
        }

        #endregion Public methods

        #region Private methods

        /// <summary>
        /// Processes the next required table pay builder action.
        /// </summary>
        /// <param name="builder">The builder.</param>
        /// <param name="unioResponse">The unio response.</param>
        private void App_ProcessNextRequiredTablePayBuilderAction(TablePayRequestBuilder builder, UNIOMessage unioRequest, ref UNIOMessage unioResponse)
        {

            // Every step re-reads POS data with a fresh query built from the builder's current
            // server, table and check. The request type is always QUERY_TABLESBYSERVERNUMBER;
            // which of the three fields are filled tells the handler how narrow the answer should
            // be.
            TablePay.TablePayRequest callPOSRequest = new TablePay.TablePayRequest();
            callPOSRequest.TerminalIPAddress = builder.TerminalIPAddress;
            callPOSRequest.TerminalSerialNumber = builder.TerminalSerialNumber;
            callPOSRequest.RequestType = TablePay.RequestTypes.QUERY_TABLESBYSERVERNUMBER;
            callPOSRequest.Server = builder.TablePayRequest.Server;
            callPOSRequest.Table = builder.TablePayRequest.Table;
            callPOSRequest.Check = builder.TablePayRequest.Check;
            // When no query is made below, the later branches read this empty response, so its
            // default responseCode and lists decide which screen is built.
            TablePay.TablePayResponse callPOSResponse = new TablePay.TablePayResponse();

            // The builder's Language setter already lowercases and the comparison ignores case
            // anyway, so FR and fr both select the French strings and layouts.
            bool french = builder.Language.Equals("fr", StringComparison.InvariantCultureIgnoreCase);

            // A null request, as passed by the push start in ProcessMessageFromTerminal, also
            // skips the lookup. So does a request without a server number. In those cases the
            // empty response created above is used.
            if (unioRequest != null && callPOSRequest.HasServer && unioRequest.Action != UNIOMessage.ACTIONTYPES.StartAppServiceRequest) //On our first call, don't look for tables.
            {
                #region Query for Tables and Checks

                callPOSResponse = RaiseRequestChecksByTable(callPOSRequest);

                #endregion Query for Tables and Checks
            }

            #region Jump-Forwards

            // The express checks run in order so that one call can skip both menus. Example: at
            // TableList the POS returns table 12 holding only check 345. The first block picks
            // table 12 and moves to CheckList. The second block then sees the same single check,
            // picks 345 and moves to PaymentMethod.
            if (ExpressPrompts)
            {
                #region Single Table
                if (builder.CurrentRequestAction == TablePayRequestBuilder.RequestActions.TableList
                    && callPOSResponse.tables.Count == 1)
                {
                    builder.TablePayRequest.Table = callPOSResponse.tables[0].tableNumber;
                    builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.CheckList;
                }
                #endregion

                #region Single Check
                if (builder.CurrentRequestAction == TablePayRequestBuilder.RequestActions.CheckList
                    && callPOSResponse.tables.Count == 1
                    && callPOSResponse.tables[0].checks.Count == 1)
                {
                    builder.TablePayRequest.Table = callPOSResponse.tables[0].tableNumber;
                    builder.TablePayRequest.Check = callPOSResponse.tables[0].checks[0].number;
                    builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.PaymentMethod;
                }
                #endregion
            }

            #endregion

            #region Handle Failure to Post Payment to POS
            // PostPaymentFailure is set only by App_ProcessPostPayment when the POS answers
            // ERROR_TABLEINUSE. The payment was taken but not recorded, so the terminal shows two
            // messages, the conversation is dropped, and the terminal is reset rather than
            // prompted again.
            if (builder.CurrentRequestAction == TablePayRequestBuilder.RequestActions.Payment && builder.PostPaymentFailure)
            {
                if (builder.TableInUse)
                {
                    unioResponse.UserMessage.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph() { Text = "PAYMENT FAILED TO POST (TABLE OPEN ON POS)" });
                }
                else
                {
                    unioResponse.UserMessage.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph() { Text = "PAYMENT FAILED TO POST TO POS" });
                }
                unioResponse.UserMessage.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph() { Text = "PAYMENT RECEIVED.  RETURN PAYMENT TERMINAL TO SERVER." });

                _requestBuilders.Remove(builder.TerminalIPAddress);
                unioResponse.Action = UNIOMessage.ACTIONTYPES.RESET;

                return;
            }
            #endregion

            #region Handle Transitions by checking the state of POS data
            // PaymentPosted is reached through PaymentComplete or PaymentSplitComplete. If the POS
            // still reports checks for the known server and table, the flow returns to the check
            // list. Otherwise nothing is left to pay and the conversation ends with RESET.
            if (builder.CurrentRequestAction == TablePayRequestBuilder.RequestActions.PaymentPosted)
            {
                if (callPOSResponse.hasChecks)
                {
                    builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.CheckList;
                }
                else
                {
                    _requestBuilders.Remove(builder.TerminalIPAddress);
                    unioResponse.Action = UNIOMessage.ACTIONTYPES.RESET;
                    return;
                }
            }

            // After the first step a server number is mandatory. Without one, the message is shown
            // and the step goes back to ServerTableCheck. This test comes before the POS result
            // codes because no lookup was made in this case.
            if (unioRequest != null && unioRequest.Action != UNIOMessage.ACTIONTYPES.StartAppServiceRequest && !callPOSRequest.HasServer)
            {
                string response = french ? TablePayStrings_FR.MESSAGE_SERVERNUMBERREQUIRED : TablePayStrings.MESSAGE_SERVERNUMBERREQUIRED;
                unioResponse.UserMessage.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph() { Text = response });
                builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.ServerTableCheck;
            }
            else if (callPOSResponse.responseCode == TablePay.ResultCodes.ERROR_COMMUNICATION)
            {
                // Each known POS error maps to a localized message and sends the flow back to
                // ServerTableCheck, which the final else branch turns into the input screen with
                // the previous values filled in. Messages with placeholders are formatted from the
                // request just sent. Example: ERROR_TABLENOTASSIGNEDTOSERVER for table 12 and
                // server 5 fills {0} with 12 and {1} with 5.
                string errorText = french ? TablePayStrings_FR.MESSAGE_POSCOMERROR : TablePayStrings.MESSAGE_POSCOMERROR;
                unioResponse.UserMessage.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph() { Text = errorText });
                builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.ServerTableCheck;
            }
            else if (callPOSResponse.responseCode == TablePay.ResultCodes.ERROR_CHECKNOTFOUND)
            {
                string errorText = french ? TablePayStrings_FR.MESSAGE_CHECKNOTFOUND : TablePayStrings.MESSAGE_CHECKNOTFOUND;
                unioResponse.UserMessage.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph() { Text = string.Format(errorText, callPOSRequest.Check) });
                builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.ServerTableCheck;
            }
            else if (callPOSResponse.responseCode == TablePay.ResultCodes.ERROR_NOTABLESFORSERVER)
            {
                string errorText = french ? TablePayStrings_FR.MESSAGE_NOTABLESFORSERVER : TablePayStrings.MESSAGE_NOTABLESFORSERVER;
                unioResponse.UserMessage.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph() { Text = errorText });
                builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.ServerTableCheck;

            }
            else if (callPOSResponse.responseCode == TablePay.ResultCodes.ERROR_NOCHECKSFORTABLE)
            {
                string errorText = french ? TablePayStrings_FR.MESSAGE_NOCHECKSFORTABLENUMBER : TablePayStrings.MESSAGE_NOCHECKSFORTABLENUMBER;
                unioResponse.UserMessage.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph() { Text = string.Format(errorText, callPOSRequest.Table) });
                builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.ServerTableCheck;
            }
            else if (callPOSResponse.responseCode == TablePay.ResultCodes.ERROR_NOCHECKSFORSERVER)
            {
                string errorText = french ? TablePayStrings_FR.MESSAGE_NOCHECKSFORTABLE : TablePayStrings.MESSAGE_NOCHECKSFORTABLE;
                unioResponse.UserMessage.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph() { Text = errorText });
                builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.ServerTableCheck;
            }
            else if (callPOSResponse.responseCode == TablePay.ResultCodes.ERROR_SERVERNOTFOUND)
            {
                string errorText = french ? TablePayStrings_FR.MESSAGE_SERVERNOTFOUND : TablePayStrings.MESSAGE_SERVERNOTFOUND;
                unioResponse.UserMessage.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph() { Text = string.Format(errorText, callPOSRequest.Server) });
                builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.ServerTableCheck;
            }
            else if (callPOSResponse.responseCode == TablePay.ResultCodes.ERROR_CHECKSETTLED)
            {
                string errorText = french ? TablePayStrings_FR.MESSAGE_CHECKISSETTLED : TablePayStrings.MESSAGE_CHECKISSETTLED;
                unioResponse.UserMessage.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph() { Text = string.Format(errorText, callPOSRequest.Check) });
                builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.ServerTableCheck;
            }
            else if (callPOSResponse.responseCode == TablePay.ResultCodes.ERROR_CHECKNOTASSIGNEDTOSERVER)
            {
                string errorText = french ? TablePayStrings_FR.MESSAGE_CHECKNOTASSIGNEDTOSERVER : TablePayStrings.MESSAGE_CHECKNOTASSIGNEDTOSERVER;
                unioResponse.UserMessage.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph() { Text = string.Format(errorText, callPOSRequest.Check, callPOSRequest.Server) });
                builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.ServerTableCheck;
            }
            else if (callPOSResponse.responseCode == TablePay.ResultCodes.ERROR_CHECKLOCKED)
            {
                string errorText = french ? TablePayStrings_FR.MESSAGE_CHECKLOCKED : TablePayStrings.MESSAGE_CHECKLOCKED;
                unioResponse.UserMessage.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph() { Text = string.Format(errorText, callPOSRequest.Check) });
                builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.ServerTableCheck;
            }
            else if (callPOSResponse.responseCode == TablePay.ResultCodes.ERROR_TABLENOTFOUND)
            {
                string errorText = french ? TablePayStrings_FR.MESSAGE_TABLENOTFOUND : TablePayStrings.MESSAGE_TABLENOTFOUND;
                unioResponse.UserMessage.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph() { Text = string.Format(errorText, callPOSRequest.Table) });
                builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.ServerTableCheck;
            }
            else if (callPOSResponse.responseCode == TablePay.ResultCodes.ERROR_TABLENOTASSIGNEDTOSERVER)
            {
                string errorText = french ? TablePayStrings_FR.MESSAGE_TABLENOTASSIGNEDTOSERVER : TablePayStrings.MESSAGE_TABLENOTASSIGNEDTOSERVER;
                unioResponse.UserMessage.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph() { Text = string.Format(errorText, callPOSRequest.Table, callPOSRequest.Server) });
                builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.ServerTableCheck;
            }
            else if (callPOSResponse.responseCode == TablePay.ResultCodes.ERROR_TRANSACTIONCANCELLED)
            {
                string errorText = french ? TablePayStrings_FR.MESSAGE_TRANSACTIONCANCELLED : TablePayStrings.MESSAGE_TRANSACTIONCANCELLED;
                unioResponse.UserMessage.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph() { Text = errorText });
                builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.ServerTableCheck;
            }
            else if (callPOSResponse.responseCode == TablePay.ResultCodes.ERROR_TRANSACTIONFAILED)
            {
                string errorText = french ? TablePayStrings_FR.MESSAGE_TRANSACTIONFAILED : TablePayStrings.MESSAGE_TRANSACTIONFAILED;
                unioResponse.UserMessage.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph() { Text = errorText });
                builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.ServerTableCheck;
            }
            else if (callPOSResponse.responseCode == TablePay.ResultCodes.ERROR_UNSPECIFIED)
            {
                string errorText = french ? TablePayStrings_FR.MESSAGE_UNSPECIFIEDERROR : TablePayStrings.MESSAGE_UNSPECIFIEDERROR;
                unioResponse.UserMessage.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph() { Text = errorText });
                builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.ServerTableCheck;
            }
            else if (callPOSResponse.responseCode == TablePay.ResultCodes.ERROR_TERMINALNOTCONFIGURED)
            {
                string errorText = french ? TablePayStrings_FR.MESSAGE_TERMINALNOTCONFIGURED : TablePayStrings.MESSAGE_TERMINALNOTCONFIGURED;
                unioResponse.UserMessage.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph() { Text = errorText });
                builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.ServerTableCheck;
            }
            else if (callPOSResponse.responseCode == TablePay.ResultCodes.ERROR_FORMATTING)
            {
                string errorText = french ? TablePayStrings_FR.MESSAGE_FORMATTINGERROR : TablePayStrings.MESSAGE_FORMATTINGERROR;
                unioResponse.UserMessage.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph() { Text = errorText });
                builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.ServerTableCheck;
            }
            else if (callPOSResponse.responseCode != TablePay.ResultCodes.None)
            {
                #region Display POS Responsetext or simulated responsetext
                // Any other non-None code shows the POS's own SourceResponseCode text when
                // present. When that is blank, the message is inferred from what was asked and
                // what came back: a check asked for but not returned, a server with no tables, or
                // a table with no checks. When none of these patterns match, the step is not
                // changed here.
                if (string.IsNullOrEmpty(callPOSResponse.SourceResponseCode) || string.IsNullOrWhiteSpace(callPOSResponse.SourceResponseCode))
                {
                    if (callPOSRequest.HasCheck && !callPOSResponse.hasChecks)
                    {
                        unioResponse.UserMessage.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph() { Text = string.Format("Check {0} not found", callPOSRequest.Check) });
                        builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.ServerTableCheck;
                    }
                    else if (callPOSRequest.HasServer && !callPOSRequest.HasTable && !callPOSRequest.HasCheck && !callPOSResponse.hasTables)
                    {
                        unioResponse.UserMessage.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph() { Text = "No Tables for Server" });
                        builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.ServerTableCheck;
                    }
                    else if (callPOSRequest.HasServer && callPOSRequest.HasTable && !callPOSRequest.HasCheck && !callPOSResponse.hasTables)
                    {
                        // Example: server 5 and table 12 sent without a check, with no tables
                        // returned, produces No Checks for Table 12.
                        unioResponse.UserMessage.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph() { Text = string.Format("No Checks for Table {0}", callPOSRequest.Table) });
                        builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.ServerTableCheck;
                    }
                }
                else
                {

                    unioResponse.UserMessage.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph() { Text = callPOSResponse.SourceResponseCode });

                    builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.ServerTableCheck;

                }


                #endregion
            }
            #endregion

            // From here on, screens read tables[0].checks[0] of the fresh query, so at these steps
            // the builder's table and check are expected to narrow the POS answer to the selected
            // check. Balances are integer cents divided by 100 and shown with two decimals in the
            // thread's current culture.
            if (builder.CurrentRequestAction == TablePayRequestBuilder.RequestActions.ViewReceipt)
            {
                // The receipt comes from a separate queryReceipt lookup through GetPOSReceipt,
                // which returns an empty string when the POS has none. It fills {0} of the receipt
                // layout, and $TITLE is replaced after formatting with the table and check title.
                string receipt = GetPOSReceipt(builder);

                #region Load dynamic layout
                string title = string.Format(french ? TablePayResources_FR.TITLE_TABLENOCHECKNO : TablePayResources.TITLE_TABLENOCHECKNO, callPOSResponse.tables[0].tableNumber, callPOSResponse.tables[0].checks[0].number);

                string layout = string.Format(french ? TablePayResources_FR.LAYOUT_RECEIPTVIEW : TablePayResources.LAYOUT_RECEIPTVIEW, receipt);

                layout = layout.Replace("$TITLE", title);

                unioResponse.Layout = layout;
                #endregion Load dynamic layout
            }
            else if (builder.CurrentRequestAction == TablePayRequestBuilder.RequestActions.CheckOptions)
            {
                // Builds three fixed menu items with the values CHECKOPTION_COUPON,
                // CHECKOPTION_DISCOUNT and CHECKOPTION_HAPPYHOUR. The layout is then formatted
                // with the items, table, check and balance. Example: balance 4550 is shown as
                // 45.50.
                string optionFormat = french ? TablePayResources_FR.LAYOUT_MENU_ITEM : TablePayResources.LAYOUT_MENU_ITEM;
                string options = string.Format(optionFormat, "CHECKOPTION_COUPON", "Coupon") +
                                 string.Format(optionFormat, "CHECKOPTION_DISCOUNT", "Discount") +
                                 string.Format(optionFormat, "CHECKOPTION_HAPPYHOUR", "Happy Hour");

                unioResponse.Layout = string.Format(french ? TablePayResources_FR.LAYOUT_CHECKOPTIONS : TablePayResources.LAYOUT_CHECKOPTIONS, options, callPOSResponse.tables[0].tableNumber, callPOSResponse.tables[0].checks[0].number, (Convert.ToDouble(callPOSResponse.tables[0].checks[0].balance) / 100).ToString("F2"));
            }
            else if (builder.CurrentRequestAction == TablePayRequestBuilder.RequestActions.EqualSplit)
            {
                // The equal-split screen shows table, check and balance. The number of splits
                // comes back in the NUMBEROFSPLITS form field, which App_ProcessRequest handles.
                unioResponse.Layout = string.Format(french ? TablePayResources_FR.LAYOUT_EQUALSPLIT : TablePayResources.LAYOUT_EQUALSPLIT, callPOSResponse.tables[0].tableNumber, callPOSResponse.tables[0].checks[0].number, (Convert.ToDouble(callPOSResponse.tables[0].checks[0].balance) / 100).ToString("F2"));
            }
            else if (builder.CurrentRequestAction == TablePayRequestBuilder.RequestActions.CustomerConfirmAmount)
            {
                // Before the customer confirms, the host is told to pass the terminal over. The
                // amount on this screen is the POS balance, not a partial AmountToPay.
                unioResponse.UserMessage.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph() { Text = (french ? TablePayStrings_FR.MESSAGE_PASSTERMINALTOCUSTOMER : TablePayStrings.MESSAGE_PASSTERMINALTOCUSTOMER) });
                unioResponse.Layout = string.Format(french ? TablePayResources_FR.LAYOUT_CUSTOMER_CONFIRMAMOUNT : TablePayResources.LAYOUT_CUSTOMER_CONFIRMAMOUNT, callPOSResponse.tables[0].tableNumber, callPOSResponse.tables[0].checks[0].number, (Convert.ToDouble(callPOSResponse.tables[0].checks[0].balance) / 100).ToString("F2"));
            }
            else if (builder.CurrentRequestAction == TablePayRequestBuilder.RequestActions.CustomerEnterTip)
            {
                unioResponse.Layout = string.Format(french ? TablePayResources_FR.LAYOUT_CUSTOMER_ENTERTIP : TablePayResources.LAYOUT_CUSTOMER_ENTERTIP, callPOSResponse.tables[0].tableNumber, callPOSResponse.tables[0].checks[0].number, (Convert.ToDouble(callPOSResponse.tables[0].checks[0].balance) / 100).ToString("F2"));

                // The tip placeholder is formatted with an English culture, so it always uses a
                // period, while the balance in the format call above follows the current culture.
                // Example: TipAmount 675 becomes 6.75.
                double tipAmount = ((Convert.ToDouble(builder.TipAmount) / 100));

                unioResponse.Layout = unioResponse.Layout.Replace("$TIPAMOUNT$", tipAmount.ToString("F2", new CultureInfo("en")));
            }
            else if (builder.CurrentRequestAction == TablePayRequestBuilder.RequestActions.CustomerConfirmAmountAndTip)
            {
                unioResponse.Layout = string.Format(french ? TablePayResources_FR.LAYOUT_CUSTOMER_CONFIRMAMOUNTANDTIP : TablePayResources.LAYOUT_CUSTOMER_CONFIRMAMOUNTANDTIP, callPOSResponse.tables[0].tableNumber, callPOSResponse.tables[0].checks[0].number, (Convert.ToDouble(callPOSResponse.tables[0].checks[0].balance) / 100).ToString("F2"));

                // AmountToPay is an int, so parsing its string form succeeds and the value is
                // converted to dollars; the total adds the tip. Example: AmountToPay 4550 and
                // TipAmount 682 give 45.50, 6.82 and a $PAYAMOUNT$ of 52.32.
                double amountDue = 0;
                if (double.TryParse(builder.AmountToPay.ToString(), out amountDue))
                {
                    amountDue = amountDue / 100;
                }

                double tipAmount = ((Convert.ToDouble(builder.TipAmount) / 100));
                double total = amountDue + tipAmount;

                unioResponse.Layout = unioResponse.Layout.Replace("$AMOUNTDUE$", amountDue.ToString("F2", new CultureInfo("en")));
                unioResponse.Layout = unioResponse.Layout.Replace("$TIPAMOUNT$", tipAmount.ToString("F2", new CultureInfo("en")));
                unioResponse.Layout = unioResponse.Layout.Replace("$PAYAMOUNT$", total.ToString("F2", new CultureInfo("en")));
            }

            else if (builder.CurrentRequestAction == TablePayRequestBuilder.RequestActions.Payment)
            {
                // Zero means no amount has been chosen yet, so the full POS balance is used. A
                // partial amount entered on the payment method screen is kept.
                if (builder.AmountToPay == 0)
                {
                    builder.AmountToPay = callPOSResponse.tables[0].checks[0].balance;
                }


                // PaymentMethod holds the menu item value chosen on the payment method screen:
                // PAYMENTMETHOD_CREDITDEBIT, PAYMENTMETHOD_CASH or PAYMENTMETHOD_GIFTCARD. It is
                // not one of the builder's short PAYMENTMETHOD_ constants.
                if (builder.PaymentMethod == "PAYMENTMETHOD_CREDITDEBIT")
                {
                    // The transaction id obtained with TRANSACTION_BEGIN is carried into the
                    // response object before the payment app is launched, so it is present on the
                    // response that is later posted.
                    builder.PaymentResponse.TransId = builder.PaymentRequest.RenvoliaTransactionId;

                    unioResponse.Action = UNIOMessage.ACTIONTYPES.ExecuteRequest;
                    if (USE_OMNI_BRIDGE)
                    {
                        // With USE_OMNI_BRIDGE set, the check number becomes the message
                        // identifier and the whole payment request travels serialized in the
                        // paymentRequest extra.
                        builder.PaymentRequest.MessageIdentifier = builder.TablePayRequest.Check;
                        unioResponse.ExecuteRequest.Class = __APP_PAYMENTOMNIBRIDGE_CLASS_ID_CREDITDEBIT;
                        unioResponse.ExecuteRequest.Package = __APP_PAYMENTOMNIBRIDGE_PACKAGE_ID;
                        unioResponse.ExecuteRequest.Extras.Add(new UNIOMessage.ExecuteDetail.ExtraParameter(UNIOMessage.ExecuteDetail.DataTypes.String, "paymentRequest", builder.PaymentRequest.SerializeRequest()));
                    }
                    else
                    {
                        unioResponse.ExecuteRequest.Class = __APP_PAYMENT_CLASS_ID;
                        unioResponse.ExecuteRequest.Package = __APP_PAYMENT_PACKAGE_ID;
                    }

                    // A negative amount is a refund. The direction goes into TransType and the
                    // Amount extra is always positive. Example: AmountToPay -1200 sends TransType
                    // REFUND and Amount 1200, while 4550 sends SALE and 4550.
                    bool refund = builder.AmountToPay < 0;

                    if (!refund)
                    {
                        unioResponse.ExecuteRequest.Extras.Add(new UNIOMessage.ExecuteDetail.ExtraParameter(UNIOMessage.ExecuteDetail.DataTypes.String, "TransType", "SALE"));
                    }
                    else
                    {
                        unioResponse.ExecuteRequest.Extras.Add(new UNIOMessage.ExecuteDetail.ExtraParameter(UNIOMessage.ExecuteDetail.DataTypes.String, "TransType", "REFUND"));
                    }
                    unioResponse.ExecuteRequest.Extras.Add(new UNIOMessage.ExecuteDetail.ExtraParameter(UNIOMessage.ExecuteDetail.DataTypes.Long, "Amount", Math.Abs(builder.AmountToPay).ToString()));
                    // ExternalID is the invoice number from the payment request obtained at
                    // TRANSACTION_BEGIN, and the EnableReceipt extra is always true.
                    unioResponse.ExecuteRequest.Extras.Add(new UNIOMessage.ExecuteDetail.ExtraParameter(UNIOMessage.ExecuteDetail.DataTypes.String, "ExternalID", builder.PaymentRequest.InvoiceNumber));
                    unioResponse.ExecuteRequest.Extras.Add(new UNIOMessage.ExecuteDetail.ExtraParameter(UNIOMessage.ExecuteDetail.DataTypes.Boolean, "EnableReceipt", "true"));

                    if (!refund && this.ForceTipPrompt)
                    {
                        unioResponse.ExecuteRequest.Extras.Add(new UNIOMessage.ExecuteDetail.ExtraParameter(UNIOMessage.ExecuteDetail.DataTypes.Boolean, "ForceTipPrompt", "true"));
                    }
                }
                else if (builder.PaymentMethod == "PAYMENTMETHOD_CASH")
                {
                    // Cash is entered on the terminal itself. The reply is an input request whose
                    // layout shows the table, check and amount due, and App_ProcessRequest reads
                    // the answer back from the AMOUNTPAID field.
                    unioResponse.Action = UNIOMessage.ACTIONTYPES.InputRequest;
                    unioResponse.Layout = string.Format(french ? TablePayResources_FR.LAYOUT_PAYMENT_CASH : TablePayResources.LAYOUT_PAYMENT_CASH, callPOSResponse.tables[0].checks[0].tableNumber, callPOSResponse.tables[0].checks[0].number, (Convert.ToDouble(builder.AmountToPay) / 100).ToString("F2"));
                    // The receipt question is inserted only when AutoPrintCashReceipt is false.
                    // Its answer returns as PRINTCUSTOMERRECEIPT, which
                    // App_ProcessPaymentResponse_Cash reads.
                    unioResponse.Layout = unioResponse.Layout.Replace("$RECEIPTPROMPT", !AutoPrintCashReceipt ? (french ? TablePayResources_FR.LAYOUT_PAYMENT_CASH_RECEIPTPROMPT : TablePayResources.LAYOUT_PAYMENT_CASH_RECEIPTPROMPT) : string.Empty);
                }
                else if (builder.PaymentMethod == "PAYMENTMETHOD_GIFTCARD")
                {
                    // The gift card amount shown includes any tip. Example: AmountToPay 4550 with
                    // TipAmount 500 displays 50.50, the same sum ProcessGiftCardPaymentRequest
                    // sends as AMOUNT.
                    double amountDue = (Convert.ToDouble(builder.AmountToPay) / 100);
                    double tipAmount = (Convert.ToDouble(builder.TipAmount) / 100);
                    amountDue = amountDue + tipAmount;
                    if (unioRequest.OptionSelected)
                    {
                        switch (unioRequest.OptionSelection)
                        {
                            // Choosing SCANBARCODE clears any typed number and launches the
                            // scanning activity. Its SCANRESULT comes back as an ExecuteResponse,
                            // which is handled near the top of App_ProcessRequest.
                            case "SCANBARCODE":
                                builder.GiftCardNumber = string.Empty;
                                unioResponse.Action = UNIOMessage.ACTIONTYPES.ExecuteRequest;
                                unioResponse.ExecuteRequest.Class = __APP_PAYMENTOMNIBRIDGE_CLASS_ID_SCAN;
                                unioResponse.ExecuteRequest.Package = __APP_PAYMENTOMNIBRIDGE_PACKAGE_ID;
                                break;
                        }
                    }
                    else
                    {
                        // Without an option selection, the card entry screen is shown.
                        // $CARDNUMBER$ is filled from the builder: it is empty the first time and
                        // holds the scanned number after a scan.
                        unioResponse.Action = UNIOMessage.ACTIONTYPES.InputRequest;
                        unioResponse.InputRequest.InputValueTag = INPUTTAG_TABLENUMBER;
                        unioResponse.Layout = string.Format(french ? TablePayResources_FR.LAYOUT_PAYMENT_GIFTCARD : TablePayResources.LAYOUT_PAYMENT_GIFTCARD, callPOSResponse.tables[0].checks[0].tableNumber, callPOSResponse.tables[0].checks[0].number, amountDue.ToString("F2"));
                        unioResponse.Layout = unioResponse.Layout.Replace("$CARDNUMBER$", builder.GiftCardNumber);
                    }
                }
            }
            else if (builder.CurrentRequestAction == TablePayRequestBuilder.RequestActions.PaymentMethod)
            {
                // Each time the payment method screen is built, the POS is told a transaction
                // begins. Its payment request is copied into the builder by serializing it and
                // deserializing into the builder's object. The card number is cleared so a new
                // method choice starts without a leftover gift card.
                builder.TablePayRequest.RequestType = TablePay.RequestTypes.TRANSACTION_BEGIN;
                builder.GiftCardNumber = string.Empty;
                TablePay.TablePayResponse beginResponse = RaiseSendTablePayTransactionRequest(builder.TablePayRequest);
                builder.PaymentRequest.DeSerializeXMLRequest(beginResponse.paymentRequest.SerializeRequest());
                if (builder.AmountToPay == 0)
                {
                    builder.AmountToPay = callPOSResponse.tables[0].checks[0].balance;
                }

                // Refund detection uses the amount after the balance default above. For a refund
                // only credit/debit is offered, and the refund layout is chosen below.
                bool refund = builder.AmountToPay < 0;

                unioResponse.Action = UNIOMessage.ACTIONTYPES.MenuDisplay;
                string availablePaymentMethods = string.Empty;
                if (this._paymentTypeEnabled_CreditDebit)
                {
                    string label = french ? TablePayResources_FR.LABEL_CREDITDEBIT : TablePayResources.LABEL_CREDITDEBIT;
                    availablePaymentMethods += string.Format(french ? TablePayResources_FR.LAYOUT_MENU_ITEM : TablePayResources.LAYOUT_MENU_ITEM, "PAYMENTMETHOD_CREDITDEBIT", label);
                }

                // Cash and gift card are added only for a payment; each enabled method appends one
                // menu item whose value is the method string later compared in the Payment step.
                if (!refund && this._paymentTypeEnabled_Cash)
                {
                    string label = french ? TablePayResources_FR.LABEL_CASH : TablePayResources.LABEL_CASH;
                    availablePaymentMethods += string.Format(french ? TablePayResources_FR.LAYOUT_MENU_ITEM : TablePayResources.LAYOUT_MENU_ITEM, "PAYMENTMETHOD_CASH", label);
                }

                if (!refund && this._paymentTypeEnabled_GiftCard)
                {
                    string label = french ? TablePayResources_FR.LABEL_GIFTCARD : TablePayResources.LABEL_GIFTCARD;
                    availablePaymentMethods += string.Format(french ? TablePayResources_FR.LAYOUT_MENU_ITEM : TablePayResources.LAYOUT_MENU_ITEM, "PAYMENTMETHOD_GIFTCARD", label);
                }

                string layout = string.Empty;

                // Layout choice: a refund uses PAYMENTMETHODSREFUND. An unsplit check uses the
                // menu with or without a receipt option, depending on EnablePOSReceipts. A split
                // check uses the layout without options.
                if (!refund)
                {
                    if (callPOSResponse.tables[0].checks[0].isSplit == false)
                    {
                        if (EnablePOSReceipts)
                        {
                            layout = french ? TablePayResources_FR.LAYOUT_PAYMENTMETHODSMENU : TablePayResources.LAYOUT_PAYMENTMETHODSMENU;
                        }
                        else
                        {
                            layout = french ? TablePayResources_FR.LAYOUT_PAYMENTMETHODSMENUNORECEIPT : TablePayResources.LAYOUT_PAYMENTMETHODSMENUNORECEIPT;
                        }
                    }
                    else
                    {
                        layout = french ? TablePayResources_FR.LAYOUT_PAYMENTMETHODSMENUNOOPTIONS : TablePayResources.LAYOUT_PAYMENTMETHODSMENUNOOPTIONS;
                    }
                }
                else
                {
                    layout = french ? TablePayResources_FR.LAYOUT_PAYMENTMETHODSREFUND : TablePayResources.LAYOUT_PAYMENTMETHODSREFUND;
                }
                string title = french ? TablePayResources_FR.TITLE_TABLENOCHECKNO : TablePayResources.TITLE_TABLENOCHECKNO;

                // For a split check the title gains a comma, the localized split label and the
                // check's splitNumber, so split 2 ends the title with the label and 2.
                title = string.Format(title, callPOSResponse.tables[0].tableNumber, callPOSResponse.tables[0].checks[0].number);
                if (callPOSResponse.tables[0].checks[0].isSplit == true)
                {
                    string splitLabel = french ? TablePayResources_FR.LABEL_SPLIT : TablePayResources.LABEL_SPLIT;
                    title += String.Format(", {0} {1}", splitLabel, callPOSResponse.tables[0].checks[0].splitNumber);
                }
                layout = layout.Replace("$PAYMENTMETHODS", availablePaymentMethods);
                layout = layout.Replace("$TITLE", title);
                // $AMOUNTDUE shows the POS balance with its sign written explicitly, so a balance
                // of -1200 appears as -12.00. $AMOUNTTOPAY, filled only for non-refunds, shows the
                // builder's amount, which may be a partial payment.
                layout = layout.Replace("$AMOUNTDUE", ((refund ? "-" : string.Empty) + (Math.Abs(Convert.ToDouble(callPOSResponse.tables[0].checks[0].balance)) / 100).ToString("F2")));
                if (!refund)
                {
                    layout = layout.Replace("$AMOUNTTOPAY", (Math.Abs(Convert.ToDouble(builder.AmountToPay)) / 100).ToString("F2"));
                }
                // The split label is filled in every variant, so a layout may use $SPLITLABEL
                // whether or not the check is split.
                layout = layout.Replace("$SPLITLABEL", french ? TablePayResources_FR.LABEL_SPLIT : TablePayResources.LABEL_SPLIT);

                unioResponse.Layout = layout;

            }
            else
            {
                #region Build Input Request/Menu Request if necessary

                // The input screen is built for ServerTableCheck and for any POS error code. The
                // known values move from the builder into the reply to prefill the fields and are
                // cleared in the builder, so whatever the terminal sends back becomes the new
                // server, table and check. A row is included only when its prompt flag is enabled;
                // disabled rows become empty strings.
                if (builder.CurrentRequestAction == TablePayRequestBuilder.RequestActions.ServerTableCheck || callPOSResponse.responseCode != TablePay.ResultCodes.None)
                {
                    unioResponse.Action = UNIOMessage.ACTIONTYPES.InputRequest;
                    unioResponse.Server = builder.TablePayRequest.Server;
                    unioResponse.Table = builder.TablePayRequest.Table;
                    unioResponse.Check = builder.TablePayRequest.Check;
                    builder.TablePayRequest.Server = string.Empty;
                    builder.TablePayRequest.Table = string.Empty;
                    builder.TablePayRequest.Check = string.Empty;


                    unioResponse.Layout = string.Format(french ? TablePayResources_FR.LAYOUT_SERVERTABLECHECKINPUT : TablePayResources.LAYOUT_SERVERTABLECHECKINPUT,
                        this.EnableServerPrompt ? string.Format(french ? TablePayResources_FR.LAYOUT_SERVERTABLECHECKINPUT_ROW_SERVER : TablePayResources.LAYOUT_SERVERTABLECHECKINPUT_ROW_SERVER, unioResponse.Server) : string.Empty,
                        this.EnableTablePrompt ? string.Format(french ? TablePayResources_FR.LAYOUT_SERVERTABLECHECKINPUT_ROW_TABLE : TablePayResources.LAYOUT_SERVERTABLECHECKINPUT_ROW_TABLE, unioResponse.Table) : string.Empty,
                        this.EnableCheckPrompt ? string.Format(french ? TablePayResources_FR.LAYOUT_SERVERTABLECHECKINPUT_ROW_CHECK : TablePayResources.LAYOUT_SERVERTABLECHECKINPUT_ROW_CHECK, unioResponse.Check) : string.Empty);
                }
                else if (builder.CurrentRequestAction == TablePayRequestBuilder.RequestActions.TableList)
                {
                    // The table menu title is English by default and is replaced with French when
                    // the builder's language is exactly fr, which the Language setter's
                    // lowercasing ensures for any casing of fr.
                    unioResponse.MenuRequest.Title = "Select Table";
                    if (builder.Language == "fr")
                    {
                        unioResponse.MenuRequest.Title = "Sélectionnez une Table";
                    }
                    unioResponse.MenuRequest.MenuTypeTag = MENUTAG_TABLELIST;
                    unioResponse.MenuRequest.Formatting = UNIOMessage.Formatting.ALIGNLEFT | UNIOMessage.Formatting.BOLD;
                    unioResponse.Server = builder.TablePayRequest.Server;

                    // Only a clean POS answer lists tables. An empty list or an error code goes to
                    // ProcessPOSFailure and returns before the reply is stamped with task id and
                    // address.
                    if (callPOSResponse.responseCode == TablePay.ResultCodes.None)
                    {
                        if (callPOSResponse.tables.Count > 0)
                        {
                            string menuItems = string.Empty;
                            foreach (var table in callPOSResponse.tables)
                            {
                                // tableTotal is text in cents, and an unparseable value stays 0.
                                // Positive and negative totals are both scaled by 100, so -2500
                                // shows as -25.00 and 4550 as 45.50.
                                double tableTotal = 0;
                                double.TryParse(table.tableTotal, out tableTotal);
                                if (tableTotal > 0)
                                {
                                    tableTotal = tableTotal / 100;
                                }
                                else if (tableTotal < 0)
                                {
                                    tableTotal = (-(Math.Abs(tableTotal) / 100));
                                }
                                string menuText = string.Empty;
                                if (ShowTableNames)
                                {
                                    menuText = table.tableName;
                                }
                                else
                                {
                                    menuText = table.tableNumber;
                                }
                                if (ShowTableDetail)
                                {
                                    menuText += string.Format(" ({0}/ {1})", table.checks.Count, tableTotal.ToString("F2"));
                                }
                                // The menu value is always tableNumber, so the selection the
                                // terminal sends back is the table number whether names or numbers
                                // are displayed.
                                menuItems += string.Format(french ? TablePayResources_FR.LAYOUT_MENU_ITEM : TablePayResources.LAYOUT_MENU_ITEM, table.tableNumber, menuText);
                            }
                            unioResponse.Layout = string.Format((french ? TablePayResources_FR.LAYOUT_TABLEMENU : TablePayResources.LAYOUT_TABLEMENU), menuItems);
                            unioResponse.Action = UNIOMessage.ACTIONTYPES.MenuDisplay;

                        }
                        else
                        {
                            // Reaching TableList with no tables is reported as
                            // ERROR_NOTABLESFORSERVER even though the POS answered without an
                            // error code.
                            ProcessPOSFailure(TablePay.ResultCodes.ERROR_NOTABLESFORSERVER, string.Empty, builder.TerminalIPAddress, builder.TerminalIPPort, ref unioResponse);
                            return;
                        }
                    }
                    else
                    {
                        ProcessPOSFailure(callPOSResponse.responseCode, callPOSResponse.responseText, builder.TerminalIPAddress, builder.TerminalIPPort, ref unioResponse);
                        return;
                    }
                }
                else if (builder.CurrentRequestAction == TablePayRequestBuilder.RequestActions.CheckList)
                {

                    // The check list covers every check of every returned table. A negative amount
                    // is written with its minus before the absolute value, so check 345 with
                    // amount -1500 reads 345 - -15.00, and with 4550 it reads 345 - 45.50.
                    unioResponse.MenuRequest.Title = french ? TablePayResources_FR.TITLE_SELECTCHECK : TablePayResources.TITLE_SELECTCHECK;
                    unioResponse.MenuRequest.MenuTypeTag = MENUTAG_CHECKLIST;
                    unioResponse.Server = builder.TablePayRequest.Server;
                    unioResponse.Table = builder.TablePayRequest.Table;
                    if (callPOSResponse.tables.Count > 0)
                    {

                        string menuItems = string.Empty;
                        foreach (var table in callPOSResponse.tables)
                        {
                            foreach (var check in table.checks)
                            {
                                bool refund = check.amount < 0;
                                string menuText = string.Format("{0} - {1}{2}", check.number, (refund ? "-" : string.Empty), (Math.Abs(Convert.ToDouble(check.amount)) / 100).ToString("F2"));
                                menuItems += string.Format(french ? TablePayResources_FR.LAYOUT_MENU_ITEM : TablePayResources.LAYOUT_MENU_ITEM, check.number, menuText);
                            }

                            // The layout is formatted again after each table with the items
                            // gathered so far, so the pass for the last table holds the full list.
                            unioResponse.Layout = string.Format((french ? TablePayResources_FR.LAYOUT_CHECKMENU : TablePayResources.LAYOUT_CHECKMENU), menuItems);
                            unioResponse.Action = UNIOMessage.ACTIONTYPES.MenuDisplay;
                        }

                    }
                    else
                    {
                        ProcessPOSFailure(TablePay.ResultCodes.ERROR_NOCHECKSFORSERVER, string.Empty, builder.TerminalIPAddress, builder.TerminalIPPort, ref unioResponse);
                        return;
                    }
                }

                // Task id and terminal address are stamped only on replies that carry an action;
                // the early returns above skip this.
                if (unioResponse != null && unioResponse.Action != UNIOMessage.ACTIONTYPES.None)
                {
                    unioResponse.TaskId = builder.TaskId;
                    unioResponse.TerminalIPAddress = builder.TerminalIPAddress;
                    unioResponse.TerminalIPPort = builder.TerminalIPPort;
                }

                #endregion
            }
            // Stores the message that led to this screen. It is null for the push start and the
            // null-request calls, and it is not updated when an early return is taken above.
            builder.CurrentRequest = unioRequest;


        }

        private void App_ProcessPaymentResponse_Cash(UNIOMessage request, ref TablePayRequestBuilder builder, ref UNIOMessage response)
        {

            // Cash approval uses AmountToPay, which App_ProcessRequest has already capped to the
            // cash tendered. The authorization code is the first six characters of the Base64 text
            // of a new GUID string, upper-cased, so each cash payment gets its own code.
            builder.PaymentResponse.ApprovedAmount = builder.AmountToPay.ToString();
            builder.PaymentResponse.AuthCode = Convert.ToBase64String(Encoding.ASCII.GetBytes(Guid.NewGuid().ToString())).Substring(0, 6).ToUpper();
            builder.PaymentResponse.CardType = "CASH";
            builder.PaymentResponse.HostCardType = "CASH";
            bool printCustomerReceipt = true;
            bool parsedPrintCustomerReceipt;
            // PRINTCUSTOMERRECEIPT is matched exactly. When it is missing, FirstOrDefault yields a
            // pair with a null value, the parse fails, and the default of printing remains.
            if (bool.TryParse(request.FormResults.FirstOrDefault(x => x.Key.Equals("PRINTCUSTOMERRECEIPT")).Value, out parsedPrintCustomerReceipt))
            {
                printCustomerReceipt = parsedPrintCustomerReceipt;
            }
            builder.PaymentResponse.PrintReceipt = printCustomerReceipt;

            App_ProcessPostPayment(request, ref builder, ref response);
        }

        private void App_ProcessPaymentResponse_GiftCard(UNIOMessage request, ref TablePayRequestBuilder builder, ref UNIOMessage response)
        {
            bool french = builder.Language.Equals("fr", StringComparison.InvariantCultureIgnoreCase);

            #region Gift Card Specific
            int approvedAmount = 0;
            string approvalCode = string.Empty;
            string receipt = string.Empty;
            string responseMessage = string.Empty;
            string renvoliaTransId = string.Empty;
            string transResponseXml = string.Empty;
            #endregion

            // On approval, the response fields are filled, the provider's receipt is queued as a
            // print job, and the payment is posted to the POS. On failure, the provider message is
            // shown and any receipt is still printed. The step stays at Payment, so the card entry
            // screen is built again.
            if (this.ProcessGiftCardPaymentRequest(builder, ref approvedAmount, ref approvalCode, ref receipt, ref responseMessage, ref renvoliaTransId, ref transResponseXml))
            {
                builder.PaymentResponse.ApprovedAmount = approvedAmount.ToString();
                builder.PaymentResponse.AuthCode = approvalCode;
                builder.PaymentResponse.CardType = "GIFT";
                builder.PaymentResponse.HostCardType = "GIFT";
                builder.PaymentResponse.TerminalReceipt = receipt;

                builder.PaymentResponse.PrintReceipt = true;

                if (!string.IsNullOrWhiteSpace(receipt))
                {
                    // The provider receipt is a text print job on this reply; POS receipts from
                    // the post are appended as further print jobs by App_ProcessPostPayment.
                    response.PrintJobs.Add(new UNIOMessage.PrintJob()
                    {
                        PrintDetail = receipt,
                        PrintJobType = UNIOMessage.PrintJob.PRINTJOBTYPES.TEXT
                    });
                }

                App_ProcessPostPayment(request, ref builder, ref response);
            }
            else
            {
                #region Log Gift Card Error

                response.UserMessage.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph() { Text = responseMessage });
                if (!string.IsNullOrWhiteSpace(receipt))
                {
                    response.PrintJobs.Add(new UNIOMessage.PrintJob()
                    {
                        PrintDetail = receipt,
                        PrintJobType = UNIOMessage.PrintJob.PRINTJOBTYPES.TEXT
                    });
                    builder.PaymentResponse.PrintReceipt = true;
                }

                #endregion
            }
        }

        private void App_ProcessPaymentResponse_CreditDebit(UNIOMessage request, ref TablePayRequestBuilder builder, ref UNIOMessage response)
        {
            // Refund is judged by the sign of AmountToPay, not by anything in the terminal's
            // answer.
            bool refund = builder.AmountToPay < 0;

            bool french = builder.Language.Equals("fr", StringComparison.InvariantCultureIgnoreCase);

            ZenbeVia.ProcessorResponseParam param = new ZenbeVia.ProcessorResponseParam();


            if (USE_OMNI_BRIDGE)
            {
                // Through the bridge, the whole result arrives as one form entry whose key matches
                // transactionresult ignoring case; it is deserialized into a fresh response
                // object.
                foreach (var item in request.FormResults)
                {
                    switch (item.Key.ToLower())
                    {
                        case "transactionresult":
                            param.DeSerializeXMLResponse(item.Value);
                            break;
                    }
                }

                // ResponseCode 0 replaces the builder's response object wholesale. Code 300 and
                // every other code return to the payment method screen: 300 with the pass-to-host
                // message, the rest with the host text or a generic fallback.
                if (param.ResponseCode == "0")
                {
                    builder.PaymentResponse = param;
                }
                else if (param.ResponseCode == "300")
                {
                    builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.PaymentMethod;
                    response.UserMessage.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph() { Text = (french ? TablePayStrings_FR.MESSAGE_PASSTERMINALTOHOST : TablePayStrings.MESSAGE_PASSTERMINALTOHOST) });
                }
                else if (param.ResponseCode != "0")
                {
                    builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.PaymentMethod;
                    if (!string.IsNullOrWhiteSpace(param.HostRespText))
                    {
                        response.UserMessage.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph() { Text = param.HostRespText });
                    }
                    else
                    {
                        response.UserMessage.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph() { Text = "Transaction was not completed" });
                    }
                }
            }
            else
            {
                // Without the bridge, each field arrives as its own form entry. Keys are matched
                // exactly, case included, and unknown keys are ignored. For a refund ProcessAmt
                // gets a leading minus, so 1200 is recorded as -1200.
                foreach (var item in request.FormResults)
                {
                    switch (item.Key)
                    {
                        case "ProcessAmt":
                            builder.PaymentResponse.ApprovedAmount = ((refund ? "-" : string.Empty) + item.Value);
                            break;
                        case "ProviderTransID":
                            builder.PaymentResponse.AuthCode = item.Value;
                            break;

                        case "CardNo":
                            builder.PaymentResponse.CardNumber = item.Value;
                            break;

                        case "EMVAppLabel":
                            builder.PaymentResponse.EMVAppLabel = item.Value;
                            break;

                        case "InvoiceNo":
                            builder.PaymentResponse.InvoiceNo = item.Value;
                            break;

                        case "TransactionReferenceNumber":
                            builder.PaymentResponse.TransactionReferenceNumber = item.Value;
                            break;

                        case "Trace":
                            builder.PaymentResponse.Trace = item.Value;
                            break;

                        case "TipAmt":
                            builder.PaymentResponse.Tip = item.Value;
                            break;

                        case "SequenceNumber":
                            builder.PaymentResponse.SequenceNumber = item.Value;
                            break;

                        case "CardCode":
                            builder.PaymentResponse.CardType = item.Value;
                            break;

                        case "MerchID":
                            builder.PaymentResponse.MerchantID = item.Value;
                            break;

                        case "Surcharge":
                            builder.PaymentResponse.Surcharge = item.Value;
                            break;

                        case "CustCardDesc":
                            builder.PaymentResponse.CustomerCardDescription = item.Value;
                            break;

                        case "HostCardType":
                            builder.PaymentResponse.HostCardType = item.Value;
                            break;

                        case "CardBalance":
                            builder.PaymentResponse.CardBalance = item.Value;
                            break;

                        case "CustName":
                            builder.PaymentResponse.CustomerName = item.Value;
                            break;

                        case "CvmResult":
                            builder.PaymentResponse.CvmResult = item.Value;
                            break;

                        case "EmvAid":
                            builder.PaymentResponse.EmvAid = item.Value;
                            break;

                        case "EmvName":
                            builder.PaymentResponse.EmvName = item.Value;
                            break;
                    }
                }
            }
            //Override
            if (string.IsNullOrWhiteSpace(builder.PaymentResponse.AuthCode) & refund)
            {
                //If AuthCode is empty, and the request is a refund, to priorities offline refund response, 
                //set the authcode flag to 000000 so the trans does not look incomplete
                builder.PaymentResponse.AuthCode = "000000";
            }

            //If TerminalReceipt available we send it back to terminal.
            if (!string.IsNullOrWhiteSpace(builder.PaymentResponse.TerminalReceipt))
            {
                // The payment app's terminal receipt goes back in the reply's Receipts list rather
                // than as a print job.
                response.Receipts.Add(builder.PaymentResponse.TerminalReceipt);
            }

            if (string.IsNullOrWhiteSpace(builder.TablePayRequest.PaymentResponse.CardEntryMode))
            {
                builder.TablePayRequest.PaymentResponse.CardEntryMode = "S";
            }

            // MC is rewritten to M/C before posting; other card type codes pass through unchanged.
            if (builder.PaymentResponse.CardType == "MC")
            {
                builder.PaymentResponse.CardType = "M/C";
            }

            // Every path through this method reaches the post; App_ProcessPostPayment itself calls
            // the POS only when ApprovedAmount is non-empty and not 0.
            App_ProcessPostPayment(request, ref builder, ref response);
        }

        /// <summary>
        /// Applications the process post payment.
        /// </summary>
        /// <param name="unioRequest">The unio request.</param>
        /// <param name="builder">The builder.</param>
        /// <param name="unioResponse">The unio response.</param>
        private void App_ProcessPostPayment(UNIOMessage unioRequest, ref TablePayRequestBuilder builder, ref UNIOMessage unioResponse)
        {
            // Check, server, table and serial number come from the builder, but the terminal
            // address comes from the incoming request. The payment response is transferred by
            // serializing the builder's object and deserializing it into the request's.
            TablePay.TablePayRequest callPosRequest = new TablePay.TablePayRequest()
            {
                RequestType = TablePay.RequestTypes.postPayment
            };

            callPosRequest.Check = builder.TablePayRequest.Check;
            callPosRequest.Server = builder.TablePayRequest.Server;
            callPosRequest.Table = builder.TablePayRequest.Table;
            callPosRequest.TerminalIPAddress = unioRequest.TerminalIPAddress;
            callPosRequest.TerminalSerialNumber = builder.TerminalSerialNumber;
            callPosRequest.PaymentResponse.DeSerializeXMLResponse(builder.PaymentResponse.SerializeResponse());

            if (callPosRequest.PaymentResponse.HostCardType == "GIFT" && builder.TipAmount != 0)
            {
                callPosRequest.PaymentResponse.Tip = builder.TipAmount.ToString();
            }

            // Only an approved, non-zero amount is posted. Example: ApprovedAmount 4550 is posted.
            // An empty amount or 0 skips the POS call and leaves the builder as it is, so the step
            // stays where the caller put it.
            if (!string.IsNullOrWhiteSpace(callPosRequest.PaymentResponse.ApprovedAmount) && callPosRequest.PaymentResponse.ApprovedAmount != "0")
            {
                TablePay.TablePayResponse postPaymentResponse = RaiseSendTablePayTransactionRequest(callPosRequest);
                #region Print Receipts
                // Each POS receipt from the post becomes its own text print job on the reply.
                if (postPaymentResponse.hasReceipts)
                {
                    foreach (string receipt in postPaymentResponse.receipts)
                    {
                        unioResponse.PrintJobs.Add(new UNIOMessage.PrintJob()
                        {
                            PrintDetail = receipt,
                            PrintJobType = UNIOMessage.PrintJob.PRINTJOBTYPES.TEXT
                        });
                    }
                }
                #endregion
                // Both payment objects are replaced after any post, so the next payment starts
                // from empty ones; the split branch then reloads the request from the POS answer.
                builder.PaymentResponse = new ZenbeVia.ProcessorResponseParam();
                builder.PaymentRequest = new ZenbeVia.ProcessorRequestParamCrDB();

                // A split check still has parts to pay. PaymentSplitComplete marks the part as
                // posted, then the step goes straight back to PaymentMethod with the POS's next
                // payment request. Success or a cancelled transaction leads to PaymentPosted,
                // where the next call chooses between the check list and RESET.
                if (postPaymentResponse.responseCode == TablePay.ResultCodes.SUCCESS_CHECKSPLIT)
                {
                    builder.PaymentSplitComplete();
                    builder.PaymentRequest.DeSerializeXMLRequest(postPaymentResponse.paymentRequest.SerializeRequest());
                    builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.PaymentMethod;
                }
                else if (postPaymentResponse.success || postPaymentResponse.responseCode == TablePay.ResultCodes.ERROR_TRANSACTIONCANCELLED)
                {
                    builder.PaymentComplete();
                }
                else
                {
                    // ERROR_TABLEINUSE sets the flags that make the next call show the failed-post
                    // screen and drop the conversation. Every failure also marks the reply as a
                    // POS error through ProcessPOSFailure.
                    if (postPaymentResponse.responseCode == TablePay.ResultCodes.ERROR_TABLEINUSE)
                    {
                        builder.PostPaymentFailure = true;
                        builder.TableInUse = true;

                    }
                    ProcessPOSFailure(postPaymentResponse.responseCode, postPaymentResponse.responseText, builder.TerminalIPAddress, builder.TerminalIPPort, ref unioResponse);
                }
            }
        }

        private void App_ProcessRequest(UNIOMessage request, ref UNIOMessage response)
        {
            // Every app-flow reply carries this app id, whatever id the request had.
            response.AppId = __APP_ID;

            bool scanBarcode = false;
            bool cancelRequest = false;
            TablePayRequestBuilder builder = GetBuilderByTerminalIp(request.TerminalIPAddress);
            // A builder is created for a start request, or when the terminal has none.
            // GetRequestPending is the exception and works with whatever builder exists.
            if (request.Action != UNIOMessage.ACTIONTYPES.GetRequestPending)
            {
                if (request.Action == UNIOMessage.ACTIONTYPES.StartAppServiceRequest || builder == null)
                {
                    StartRequest(request.TerminalIPAddress, request.TerminalIPPort, Guid.NewGuid(), DEFAULT_LANGUAGE);
                    builder = GetBuilderByTerminalIp(request.TerminalIPAddress);
                    builder.TablePayRequest.TerminalSerialNumber = request.TerminalSerialNumber;
                    builder.TerminalSerialNumber = request.TerminalSerialNumber;
                }
            }

            // The language is read before any LANG_ option below is applied. Messages added during
            // this call therefore use the previous language, while the screen built by the next
            // action reads the builder again and uses the new one.
            bool french = builder.Language.Equals("fr", StringComparison.InvariantCultureIgnoreCase);

            // A LANG_ option restarts the conversation in that language. The action is rewritten
            // to StartAppServiceRequest, so the POS lookup is skipped, and NewRequest makes the
            // state switch below move to ServerTableCheck. The prefix test ignores case but the
            // switch does not, so lang_fr restarts without changing the language.
            if (request.Action == UNIOMessage.ACTIONTYPES.OptionRequest
                && request.OptionSelection.StartsWith("LANG_", StringComparison.InvariantCultureIgnoreCase))
            {

                request.Action = UNIOMessage.ACTIONTYPES.StartAppServiceRequest;
                builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.NewRequest;
                switch (request.OptionSelection)
                {
                    case "LANG_FR":
                        builder.Language = "fr";
                        break;
                    case "LANG_EN":
                        builder.Language = "en";
                        break;
                }
            }

            #region StandardRequest
            if (request.Action != UNIOMessage.ACTIONTYPES.InputResponse)
            {
                // A scan result is accepted only while the Payment step is active. scanBarcode
                // then stops the gift card from being charged in this same call, so the entry
                // screen is built showing the scanned number instead.
                if (request.Action == UNIOMessage.ACTIONTYPES.ExecuteResponse)
                {
                    //Scan Response
                    if (builder.CurrentRequestAction == TablePayRequestBuilder.RequestActions.Payment)
                    {
                        if (request.FormResults.Any(k => k.Key.Equals("SCANRESULT", StringComparison.InvariantCultureIgnoreCase)))
                        {
                            KeyValuePair<string, string> result = request.FormResults.First(k => k.Key.Equals("SCANRESULT", StringComparison.InvariantCultureIgnoreCase));
                            if (!string.IsNullOrWhiteSpace(result.Value))
                            {
                                builder.GiftCardNumber = request.FormResults.First(k => k.Key.Equals("SCANRESULT", StringComparison.InvariantCultureIgnoreCase)).Value;
                                scanBarcode = true;
                            }
                        }
                    }
                }
            }

            // Option taps are handled here unless the result page is showing. They change the step
            // or the tip, or queue a receipt print, and then go on to build the next screen. TIP_
            // options leave the step unchanged, so the current screen is rebuilt with the new tip.
            if (request.Action == UNIOMessage.ACTIONTYPES.OptionRequest
                && !(builder.CurrentRequestAction == TablePayRequestBuilder.RequestActions.ConfirmReceiptPrint)) //We want to bypass when Result Page is showing
            {
                switch (request.OptionSelection)
                {
                    case "CHECKOPTIONS":
                        builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.CheckOptions;
                        break;
                    case "EQUALSPLIT":
                        builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.EqualSplit;
                        break;
                    case "PRINTRECEIPT":
                        ProcessRequest_GetPOSReceiptForPrint(builder, ref response);
                        break;
                    case "VIEWRECEIPT":
                        builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.ViewReceipt;
                        break;
                    case "TIP_NONE":
                        {
                            builder.TipAmount = 0;
                        }
                        break;
                    case "TIP_10":
                        {
                            // Percentage tips are rounded by Convert.ToInt32, which rounds exact
                            // halves to even. Example: AmountToPay 4000 gives TIP_10 400, TIP_15
                            // 600 and TIP_20 800 cents.
                            builder.TipAmount = Convert.ToInt32(builder.AmountToPay * 0.10);
                        }
                        break;
                    case "TIP_15":
                        {
                            builder.TipAmount = Convert.ToInt32(builder.AmountToPay * 0.15);
                        }
                        break;
                    case "TIP_20":
                        {
                            builder.TipAmount = Convert.ToInt32(builder.AmountToPay * 0.20);
                        }
                        break;
                }


            }
            else
            {
                #region ActionIf - Execute/Input Response
                switch (builder.CurrentRequestAction)
                {
                    // At customer confirmation, OK moves to Payment. Any other result clears the
                    // tip and returns to the payment method screen. In both cases the host is told
                    // to take the terminal back.
                    case TablePayRequestBuilder.RequestActions.CustomerConfirmAmount:
                        if (request.ResultType == UNIOMessage.ResultTypes.OK)
                        {
                            response.UserMessage.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph() { Text = (french ? TablePayStrings_FR.MESSAGE_PASSTERMINALTOHOST : TablePayStrings.MESSAGE_PASSTERMINALTOHOST) });
                            builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.Payment;
                        }
                        else
                        {
                            response.UserMessage.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph() { Text = (french ? TablePayStrings_FR.MESSAGE_PASSTERMINALTOHOST : TablePayStrings.MESSAGE_PASSTERMINALTOHOST) });
                            builder.TipAmount = 0;
                            builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.PaymentMethod;
                        }
                        break;

                    // TIPAMOUNT is entered in dollars and stored in cents, so 6.75 becomes 675. An
                    // unparseable entry keeps the previous tip, and the flow still moves on to the
                    // amount-and-tip confirmation.
                    case TablePayRequestBuilder.RequestActions.CustomerEnterTip:
                        if (request.ResultType == UNIOMessage.ResultTypes.OK)
                        {
                            if (request.FormResults.Any(x => x.Key == "TIPAMOUNT"))
                            {
                                KeyValuePair<string, string> result = request.FormResults.First(x => x.Key == "TIPAMOUNT");

                                double d = 0;
                                if (double.TryParse(result.Value, out d))
                                {
                                    builder.TipAmount = Convert.ToInt32(d * 100);
                                }
                            }

                            builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.CustomerConfirmAmountAndTip;
                        }
                        else
                        {
                            response.UserMessage.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph() { Text = (french ? TablePayStrings_FR.MESSAGE_PASSTERMINALTOHOST : TablePayStrings.MESSAGE_PASSTERMINALTOHOST) });
                            builder.TipAmount = 0;
                            builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.PaymentMethod;
                        }
                        break;

                    // Declining the combined confirmation returns to tip entry, not to the payment
                    // method screen, so the customer can change only the tip.
                    case TablePayRequestBuilder.RequestActions.CustomerConfirmAmountAndTip:
                        if (request.ResultType == UNIOMessage.ResultTypes.OK)
                        {
                            response.UserMessage.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph() { Text = (french ? TablePayStrings_FR.MESSAGE_PASSTERMINALTOHOST : TablePayStrings.MESSAGE_PASSTERMINALTOHOST) });
                            builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.Payment;
                        }
                        else
                        {
                            builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.CustomerEnterTip;
                        }
                        break;

                    case TablePayRequestBuilder.RequestActions.ViewReceipt:
                        builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.PaymentMethod;
                        break;

                    // An equal split needs exactly one form field, NUMBEROFSPLITS, with a value
                    // above one. Example: 3 asks the POS for TRANSACTION_SPLITCHECK in 3 parts. On
                    // success AmountToPay is reset to 0, so the next method screen uses the
                    // balance the next lookup reports, and the payment request is reloaded from
                    // the split answer. A value of 1, a non-number or a failed split shows a
                    // message and stays on the split screen.
                    case TablePayRequestBuilder.RequestActions.EqualSplit:
                        if (request.ResultType == UNIOMessage.ResultTypes.OK)
                        {
                            int numberOfSplits = 0;
                            if (request.FormResults.Count == 1)
                            {
                                KeyValuePair<string, string> keyValuePair = request.FormResults[0];
                                if (keyValuePair.Key == "NUMBEROFSPLITS")
                                {
                                    keyValuePair = request.FormResults[0];
                                    int.TryParse(keyValuePair.Value, out numberOfSplits);
                                }
                            }

                            if (numberOfSplits > 1)
                            {
                                builder.TablePayRequest.RequestType = TablePay.RequestTypes.TRANSACTION_BEGIN;
                                TablePay.TablePayRequest splitRequest = new TablePay.TablePayRequest()
                                {
                                    TerminalIPAddress = builder.TablePayRequest.TerminalIPAddress,
                                    TerminalSerialNumber = builder.TerminalSerialNumber,
                                    Check = builder.TablePayRequest.Check,
                                    Server = builder.TablePayRequest.Server,
                                    Table = builder.TablePayRequest.Table,
                                    RequestType = TablePay.RequestTypes.TRANSACTION_SPLITCHECK,
                                    NumberOfSplits = numberOfSplits
                                };
                                var splitResponse = RaiseTablePayQuery(splitRequest);
                                if (splitResponse.responseCode == TablePay.ResultCodes.None)
                                {
                                    builder.AmountToPay = 0;
                                    builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.PaymentMethod;
                                    builder.PaymentRequest = new ZenbeVia.ProcessorRequestParamCrDB();
                                    builder.PaymentRequest.DeSerializeXMLRequest(splitResponse.paymentRequest.SerializeRequest());


                                }
                                else
                                {
                                    response.UserMessage.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph() { Text = (french ? "Échec du fractionnement" : "Split failed") });
                                }
                            }
                            else
                            {
                                response.UserMessage.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph() { Text = (french ? "Le nombre de divisions doit être supérieur ou égal à deux" : "Number of Splits must be two or more") });
                            }
                        }
                        else
                        {
                            builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.PaymentMethod;
                        }
                        break;

                    // Only CHECKOPTION_EQUALSPLIT, compared after upper-casing, moves on. Any
                    // other value leaves the step at CheckOptions, so the options screen is built
                    // again. Cancelling returns to the payment method screen.
                    case TablePayRequestBuilder.RequestActions.CheckOptions:
                        if (request.ResultType == UNIOMessage.ResultTypes.OK)
                        {
                            if (request.FormResults.Count == 1)
                            {
                                KeyValuePair<string, string> keyValuePair = request.FormResults[0];
                                switch (keyValuePair.Value.ToUpper())
                                {
                                    case "CHECKOPTION_EQUALSPLIT":
                                        builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.EqualSplit;
                                        break;
                                }
                            }
                        }
                        else
                        {
                            builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.PaymentMethod;
                        }
                        break;


                    // The first screen after a start moves to ServerTableCheck whatever the
                    // terminal answered.
                    case TablePayRequestBuilder.RequestActions.NewRequest:
                        builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.ServerTableCheck;
                        break;

                    case TablePayRequestBuilder.RequestActions.ServerTableCheck:
                    case TablePayRequestBuilder.RequestActions.TableList:
                    case TablePayRequestBuilder.RequestActions.CheckList:
                        // The three entry steps share one parser. Form keys are upper-cased and
                        // matched to the input tags, and absent keys leave the builder's values
                        // alone; the input screen cleared those values before it was displayed.
                        if (request.ResultType == UNIOMessage.ResultTypes.OK)
                        {
                            #region Get Server/Table/Check Inputs

                            foreach (KeyValuePair<string, string> keyValuePair in request.FormResults)
                            {
                                switch (keyValuePair.Key.ToUpper())
                                {
                                    case INPUTTAG_SERVERNUMBER:
                                        builder.TablePayRequest.Server = keyValuePair.Value;
                                        break;

                                    case INPUTTAG_TABLENUMBER:
                                        builder.TablePayRequest.Table = keyValuePair.Value;
                                        break;

                                    case INPUTTAG_CHECKNUMBER:
                                        builder.TablePayRequest.Check = keyValuePair.Value;
                                        break;
                                }
                            }

                            #endregion Get Server/Table/Check Inputs

                            #region If Check/Table not selected

                            // The next step follows from what is known. Examples with server 5: no
                            // table and no check goes to TableList, table 12 without a check goes
                            // to CheckList, and check 345 goes straight to PaymentMethod. On the
                            // list screens, a missing selection only adds a message and leaves the
                            // step unchanged.
                            if (builder.CurrentRequestAction == TablePayRequestBuilder.RequestActions.TableList
                                && !builder.TablePayRequest.HasTable)
                            {
                                response.UserMessage.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph() { Text = (french ? "Veuillez sélectionner une table pour continuer" : "Please select a Table to continue") });
                            }
                            else if (builder.CurrentRequestAction == TablePayRequestBuilder.RequestActions.CheckList
                                && !builder.TablePayRequest.HasCheck)
                            {
                                response.UserMessage.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph() { Text = (french ? "Veuillez sélectionner un chèque pour continuer" : "Please select a Check to continue") });
                            }
                            else if (builder.TablePayRequest.HasServer && builder.TablePayRequest.HasCheck)
                            {
                                builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.PaymentMethod;
                            }
                            else
                            {
                                if (!builder.TablePayRequest.HasTable && !builder.TablePayRequest.HasCheck)
                                {
                                    builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.TableList;
                                }
                                else if (builder.TablePayRequest.HasTable && !builder.TablePayRequest.HasCheck)
                                {
                                    builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.CheckList;
                                }
                            }

                            #endregion If Check/Table not selected
                        }
                        else
                        {
                            // Any non-OK result on an entry screen cancels the whole conversation,
                            // which the cancelRequest block below reports to the POS.
                            cancelRequest = true;
                        }
                        break;

                    case TablePayRequestBuilder.RequestActions.PaymentMethod:
                        if (request.ResultType == UNIOMessage.ResultTypes.OK)
                        {
                            // AMOUNTTOPAY is entered in dollars, and only a positive value
                            // replaces the amount. For example, 20.00 sets 2000 cents, while 0,
                            // blank or text keeps the previous amount; an amount of 0 later means
                            // the full balance.
                            foreach (var item in request.FormResults)
                            {
                                switch (item.Key.ToUpper())
                                {
                                    case "AMOUNTTOPAY":
                                        double amountToPay = 0;
                                        double.TryParse(item.Value, out amountToPay);
                                        if (amountToPay > 0)
                                        {
                                            builder.AmountToPay = Convert.ToInt32(amountToPay * 100);
                                        }
                                        break;

                                    case MENUTAG_PAYMENTMETHOD:
                                        builder.PaymentMethod = item.Value;
                                        break;

                                    default:
                                        break;
                                }
                            }
                            // Any chosen method moves to Payment. An OK without a PAYMENTMETHOD
                            // field leaves the step unchanged, so the method screen is shown
                            // again.
                            if (!string.IsNullOrWhiteSpace(builder.PaymentMethod))
                            {
                                if (builder.PaymentMethod == "PAYMENTMETHOD_GIFTCARD")
                                {
                                    builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.Payment;
                                }
                                else
                                {
                                    builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.Payment;
                                }
                            }
                        }
                        else
                        {
                            cancelRequest = true;
                        }
                        break;

                    case TablePayRequestBuilder.RequestActions.Payment:
                        if (request.ResultType == UNIOMessage.ResultTypes.OK)
                        {
                            switch (builder.PaymentMethod)
                            {
                                case "PAYMENTMETHOD_CREDITDEBIT":
                                    App_ProcessPaymentResponse_CreditDebit(request, ref builder, ref response);
                                    break;

                                case "PAYMENTMETHOD_CASH":
                                    // AMOUNTPAID is matched ignoring case and converted to cents.
                                    // If it is less than the amount due, only the tendered amount
                                    // is recorded: due 4550 with 30.00 tendered records 3000,
                                    // while 50.00 tendered keeps 4550. Zero or unparseable input
                                    // asks for the cash tendered and stays on the cash screen.
                                    double amountPaid = 0;
                                    KeyValuePair<string, string> keyValuePair = request.FormResults.FirstOrDefault(x => x.Key.ToUpper() == "AMOUNTPAID");
                                    double.TryParse(keyValuePair.Value, out amountPaid);
                                    int amountPaidInPennies = Convert.ToInt32(amountPaid * 100);
                                    if (amountPaidInPennies < builder.AmountToPay)
                                    {
                                        builder.AmountToPay = amountPaidInPennies;
                                    }
                                    if (amountPaidInPennies > 0)
                                    {
                                        App_ProcessPaymentResponse_Cash(request, ref builder, ref response);
                                    }
                                    else
                                    {
                                        string response1 = french ? TablePayStrings_FR.MESSAGE_ENTERCASHTENDERED : TablePayStrings.MESSAGE_ENTERCASHTENDERED;
                                        response.UserMessage.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph() { Text = response1 });
                                    }
                                    break;

                                case "PAYMENTMETHOD_GIFTCARD":
                                    #region scan or enter gift card
                                    // A typed card number arrives as CARDNUMBER, matched exactly,
                                    // on an InputResponse; a blank value keeps any earlier number.
                                    // The card is charged only when a number is known and was not
                                    // just scanned in this same call.
                                    if (request.Action == UNIOMessage.ACTIONTYPES.InputResponse)
                                    {
                                        if (request.FormResults.Any(x => x.Key == "CARDNUMBER"))
                                        {
                                            KeyValuePair<string, string> result = request.FormResults.First(x => x.Key.Equals("CARDNUMBER"));
                                            if (!string.IsNullOrWhiteSpace(result.Value))
                                            {
                                                builder.GiftCardNumber = request.FormResults.First(x => x.Key.Equals("CARDNUMBER")).Value;
                                            }
                                        }
                                    }

                                    if (!string.IsNullOrWhiteSpace(builder.GiftCardNumber)
                                        && !scanBarcode)
                                    {
                                        App_ProcessPaymentResponse_GiftCard(request, ref builder, ref response);
                                    }
                                    #endregion
                                    break;
                            }
                        }
                        else
                        {
                            // Cancelling on a payment screen clears the chosen method and returns
                            // to the method screen instead of ending the conversation.
                            builder.PaymentMethod = string.Empty;
                            builder.CurrentRequestAction = TablePayRequestBuilder.RequestActions.PaymentMethod;
                        }
                        break;
                }
                #endregion
            }

            #endregion StandardRequest

            // Cancellation tells the POS with TRANSACTION_CANCEL using the builder's current
            // values, which the input screen may already have cleared. It then drops the
            // conversation and resets the terminal, and no next screen is built.
            if (cancelRequest)
            {
                //Bail out and reset the state

                TablePay.TablePayRequest callPosRequest = new TablePay.TablePayRequest()
                {
                    TerminalIPAddress = builder.TablePayRequest.TerminalIPAddress,
                    TerminalSerialNumber = builder.TerminalSerialNumber,
                    Check = builder.TablePayRequest.Check,
                    Server = builder.TablePayRequest.Server,
                    Table = builder.TablePayRequest.Table,
                    RequestType = TablePay.RequestTypes.TRANSACTION_CANCEL
                };

                RaiseTablePayQuery(callPosRequest);

                _requestBuilders.Remove(request.TerminalIPAddress);
                response.Action = UNIOMessage.ACTIONTYPES.RESET;
                return;
            }

            App_ProcessNextRequiredTablePayBuilderAction(builder, request, ref response);
        }

        private void App_ProcessRepostPaymentToPOS(string renvoliaTransId)
        {
            try
            {

                TransactionUtilityRequest transRequest = new TransactionUtilityRequest();
                transRequest.ActionType = TransactionUtilityRequest.ACTIONTYPES.POSTTRANSTOPOS;
                transRequest.RenvoliaTransId = renvoliaTransId;
                using (TcpClient client = new TcpClient(TablePay.TablePayConnector._tablePayHostIpAddress.ToString(), TablePay.TablePayConnector._tablePayHostPort))
                {
                    client.ReceiveTimeout = 1000;
                    client.SendTimeout = 1000;
                    client.Client.Send(Encoding.ASCII.GetBytes(transRequest.XML));
                    string responseBody = string.Empty;
                    DateTime expireTime = DateTime.Now.AddSeconds(10);

                    while (!responseBody.EndsWith(string.Format("</{0}>", "TRANSACTIONUTILITYREQUEST"), StringComparison.InvariantCultureIgnoreCase) && DateTime.Now < expireTime)
                    {
                        try
                        {
                            byte[] buffy = new byte[1024];
                            int bytes = client.Client.Receive(buffy, buffy.Length, SocketFlags.None);
                            MemoryStream stream = new MemoryStream();
                            stream.Write(buffy, 0, bytes);
                            responseBody += Encoding.UTF8.GetString(stream.ToArray());
                        }
                        catch (TimeoutException)
                        {
                        }
                        catch (Exception)
                        {
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Gets the builder by terminal ip.
        /// </summary>
        /// <param name="ipAddress">The ip address.</param>
        /// <returns></returns>
        private TablePayRequestBuilder GetBuilderByTerminalIp(string ipAddress)
        {
            // Finds the builder by scanning the stored values and comparing TerminalIPAddress with
            // an exact, case-sensitive match. StartRequest stores each builder under that same
            // address, so this finds what a key lookup would. Returns null when the terminal has
            // no conversation.
            return _requestBuilders.Values.FirstOrDefault(x => x.TerminalIPAddress.Equals(ipAddress));
        }

        /// <summary>
        /// Gets the POS receipt.
        /// </summary>
        /// <param name="builder">The builder.</param>
        /// <returns></returns>
        private string GetPOSReceipt(TablePayRequestBuilder builder)
        {
            #region Query POS server for receipt data
            // The receipt is fetched with a queryReceipt request through RaiseTablePayQuery, built
            // from the builder's current server, table and check.
            TablePay.TablePayRequest callPOSRequest = new TablePay.TablePayRequest();
            callPOSRequest.TerminalIPAddress = builder.TerminalIPAddress;
            callPOSRequest.TerminalSerialNumber = builder.TerminalSerialNumber;
            callPOSRequest.RequestType = TablePay.RequestTypes.queryReceipt;
            callPOSRequest.Check = builder.TablePayRequest.Check;
            callPOSRequest.Server = builder.TablePayRequest.Server;
            callPOSRequest.Table = builder.TablePayRequest.Table;

            TablePay.TablePayResponse callPOSResponse = RaiseTablePayQuery(callPOSRequest);

            // Preference order: first the first entry of the response's receipts list, then the
            // receipt on the first check of the first table. An error code, or no receipt at all,
            // yields an empty string, which callers treat as not available.
            if (callPOSResponse.responseCode == TablePay.ResultCodes.None)
            {
                if (callPOSResponse.receipts.Count > 0)
                {
                    return (callPOSResponse.receipts[0]);
                }
                else if (callPOSResponse.tables.Count > 0 && callPOSResponse.tables[0].checks.Count > 0 && !string.IsNullOrWhiteSpace(callPOSResponse.tables[0].checks[0].receipt))
                {
                    return (callPOSResponse.tables[0].checks[0].receipt);
                }
                else
                {
                    return string.Empty;
                }
            }
            else
            {
                return string.Empty;
            }
            #endregion
        }

        private void LoadTablesChecksForUNIOResponse(ref TablePay.TablePayResponse tablePayResponse, ref UNIOMessage unioResponse)
        {
        }

        /// <summary>
        /// Processes the gift card payment through the local transaction service.
        /// </summary>
        /// <param name="builder">The request builder.</param>
        /// <param name="approvedAmount">The approved amount.</param>
        /// <param name="approvalCode">The approval code.</param>
        /// <param name="receipt">The receipt.</param>
        /// <param name="responseMessage">The response message.</param>
        /// <returns>true if transaction successful</returns>
        private bool ProcessGiftCardPaymentRequest(TablePayRequestBuilder builder, ref int approvedAmount, ref string approvalCode, ref string receipt, ref string responseMessage, ref string renvoliaTransId, ref string transResponseXml)
        {
            // French is used only for the error and timeout texts built here; the approval and
            // decline texts are English in both languages.
            bool french = builder.Language.Equals("fr", StringComparison.InvariantCultureIgnoreCase);

            bool result = true;

            #region Issue Gift Card Request
            // The request is a flat XML string. Check, card number and server are escaped with
            // SecurityElement.Escape, so < becomes &lt; and & becomes &amp;. AMOUNT is AmountToPay
            // plus TipAmount in cents, so 4550 and 500 send 5050.
            string transRequest = "<TRANS><REQUEST_TYPE>10</REQUEST_TYPE><ACTION_TYPE>10</ACTION_TYPE>"
                                   + string.Format("<REQ_TRANS_ID>{0}</REQ_TRANS_ID>", SecurityElement.Escape(builder.TablePayRequest.Check)) //set trans id as Check #
                                   + string.Format("<AMOUNT>{0}</AMOUNT>", builder.AmountToPay + builder.TipAmount)
                                   + "<PROVIDER>PTREE</PROVIDER>"
                                   + string.Format("<CARD_NO>{0}</CARD_NO>", SecurityElement.Escape(builder.GiftCardNumber))
                                   + "<REGISTER>TPAY</REGISTER>"
                                   + string.Format("<CASHIER>{0}</CASHIER>", SecurityElement.Escape(builder.TablePayRequest.Server))
                                   + "<CLIENT_ID></CLIENT_ID><NO_TRANS_LOGGING>true</NO_TRANS_LOGGING></TRANS>";

            string response = string.Empty;
            // The whole exchange has a two-minute deadline, checked between reads, while each
            // socket send and receive is limited to one second.
            DateTime expireTime = DateTime.Now.AddMinutes(2);
            try
            {
                using (TcpClient client = new TcpClient(TablePay.TablePayConnector._tablePayHostIpAddress.ToString(), TablePay.TablePayConnector._tablePayHostPort))
                {
                    client.ReceiveTimeout = 1000;
                    client.SendTimeout = 1000;
                    client.Client.Send(Encoding.ASCII.GetBytes(transRequest));
                    // Reads until the gathered text ends with </TRANS>, ignoring case, or the
                    // deadline passes. Each read of up to 1024 bytes is decoded as UTF-8 and
                    // appended. Receive timeouts surface as socket exceptions and are swallowed,
                    // so the loop reads again. Other exceptions set the failure message, but the
                    // loop still runs until a complete reply or the deadline.
                    while (!response.EndsWith("</TRANS>", StringComparison.InvariantCultureIgnoreCase) && DateTime.Now < expireTime)
                    {
                        try
                        {
                            byte[] buffy = new byte[1024];
                            int bytes = client.Client.Receive(buffy, buffy.Length, SocketFlags.None);
                            MemoryStream stream = new MemoryStream();
                            stream.Write(buffy, 0, bytes);
                            response += Encoding.UTF8.GetString(stream.ToArray());
                        }
                        catch (TimeoutException)
                        {
                        }
                        catch (SocketException)
                        {
                        }
                        catch (Exception)
                        {
                            result = false;
                            responseMessage = (french ? TablePayStrings_FR.MESSAGE_TRANSACTIONERROR : TablePayStrings.MESSAGE_TRANSACTIONERROR);
                        }
                    }

                    if (response.EndsWith("</TRANS>", StringComparison.InvariantCultureIgnoreCase))
                    {
                        #region Parse result
                        XmlDocument xmlDoc = new XmlDocument();
                        // With XmlResolver set to null, the parser does not resolve external
                        // resources that the reply may reference.
                        xmlDoc.XmlResolver = null;
                        xmlDoc.LoadXml(response);

                        // Fields are read by element name from the first child node of the
                        // document. PAYLinqTransId and the raw reply are returned to the caller
                        // before the result code is examined.
                        XmlNode responseNode = xmlDoc.ChildNodes[0];

                        renvoliaTransId = responseNode["PAYLinqTransId"].InnerText;
                        transResponseXml = response;

                        string processedAmount = responseNode["ProcessedAmount"].InnerText;
                        string providerTransId = responseNode["ProviderTransID"].InnerText;
                        string customerReceipt = responseNode["CustomerReceipt"].InnerText;

                        // TransRespCode 0 with a positive ProcessedAmount is an approval. The
                        // provider transaction id becomes the approval code, CustomerReceipt
                        // becomes the receipt, and the card number is recorded on the builder's
                        // payment response.
                        if (responseNode["TransRespCode"].InnerText == "0")
                        {
                            //Transaction Complete
                            int outInt = 0;
                            if (int.TryParse(processedAmount, out outInt))
                            {
                                approvedAmount = outInt;
                            }

                            if (approvedAmount > 0)
                            {
                                builder.PaymentResponse.CardNumber = builder.GiftCardNumber;
                                approvalCode = providerTransId;
                                receipt = customerReceipt;
                                responseMessage = "Transaction Approved";
                                result = true;
                            }
                            else
                            {
                                responseMessage = "Transaction Declined";
                            }
                        }
                        else
                        {
                            // Failure text prefers the Verbiage element, then TransRespMsg, then
                            // the generic localized transaction error.
                            result = false;
                            if (responseNode["Verbiage"] != null) //Gift Card Providers will return Verbiage
                            {
                                responseMessage = responseNode["Verbiage"].InnerText;
                            }
                            else if (responseNode["TransRespMsg"] != null)
                            {
                                responseMessage = responseNode["TransRespMsg"].InnerText;
                            }
                            else
                            {
                                responseMessage = (french ? TablePayStrings_FR.MESSAGE_TRANSACTIONERROR : TablePayStrings.MESSAGE_TRANSACTIONERROR);
                            }
                        }
                        #endregion                        
                    }
                    else
                    {
                        // When no complete </TRANS> reply arrives before the deadline, the result
                        // is reported as a timeout with the localized timeout message.
                        result = false;
                        responseMessage = (french ? TablePayStrings_FR.MESSAGE_TRANSACTIONTIMEDOUT : TablePayStrings.MESSAGE_TRANSACTIONTIMEDOUT);
                    }
                }
            }
            catch (Exception)
            {
                result = false;
                responseMessage = (french ? TablePayStrings_FR.MESSAGE_TRANSACTIONERROR : TablePayStrings.MESSAGE_TRANSACTIONERROR);
            }
            #endregion
            // The tip is cleared on every outcome, so a later attempt in the same conversation
            // charges AmountToPay alone unless a tip is chosen again.
            builder.TipAmount = 0;

            return result;
        }

        /// <summary>
        /// Processes the next required table pay builder action.
        /// </summary>
        /// <param name="builder">The builder.</param>
        /// <param name="unioResponse">The unio response.</param>
        private void ProcessNextRequiredTablePayBuilderAction(TablePayRequestBuilder builder, ref UNIOMessage unioResponse)
        {
            // Terminal-driven flow, in which the terminal runs the payment itself. Once a check is
            // known and no method has been chosen (Status RequiresPaymentMethod),
            // TRANSACTION_BEGIN is sent. On a clean answer the reply is a PaymentRequest carrying
            // server, table, check and the POS payment request, and the terminal's result comes
            // back through ProcessRequest_PostPayment. With any other code the reply is left
            // unchanged.
            if (builder.Status == TablePayRequestBuilder.Statuses.RequiresPaymentMethod)
            {
                builder.TablePayRequest.RequestType = TablePay.RequestTypes.TRANSACTION_BEGIN;
                TablePay.TablePayResponse startResponse = RaiseSendTablePayTransactionRequest(builder.TablePayRequest);
                if (startResponse.responseCode == TablePay.ResultCodes.None)
                {
                    unioResponse.ResultType = UNIOMessage.ResultTypes.OK;
                    unioResponse.Action = UNIOMessage.ACTIONTYPES.PaymentRequest;
                    unioResponse.Check = builder.TablePayRequest.Check;
                    unioResponse.Server = builder.TablePayRequest.Server;
                    unioResponse.Table = builder.TablePayRequest.Table;

                    unioResponse.TransactionRequest.IsTablePayTransaction = true;
                    unioResponse.TransactionRequest.PaymentRequest.DeSerializeXMLRequest(startResponse.paymentRequest.SerializeRequest());
                }
            }
            else
            {
                #region Build Input Request/Menu Request if necessary

                // Otherwise the first missing value is requested, in the fixed order server,
                // table, check; each is asked for as typed entry or as a menu depending on the
                // runtime flags.
                if (RequireInputServerNumber && string.IsNullOrWhiteSpace(builder.TablePayRequest.Server))
                {
                    // The reply is replaced by the predefined UNIOMessage request and then tagged,
                    // so ProcessInputResponse knows which field the answer fills.
                    unioResponse = UNIOMessage.REQUEST_INPUT_SERVERNUMBER;
                    unioResponse.InputRequest.InputValueTag = INPUTTAG_SERVERNUMBER;
                }
                else if (RequireInputTableNumber && string.IsNullOrWhiteSpace(builder.TablePayRequest.Table))
                {
                    if (EnterTableNumberById)
                    {
                        // Typed table entry: used only when SelectTableByEntry is set; the answer
                        // returns tagged TABLENUMBER and lands in the builder's table.
                        unioResponse = UNIOMessage.REQUEST_INPUT_TABLENUMBER;
                        unioResponse.InputRequest.Message.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph()
                        {
                            Text = "Enter Table #"
                        });
                        unioResponse.InputRequest.InputValueTag = INPUTTAG_TABLENUMBER;
                    }
                    else
                    {
                        // Table menu items come from a QUERY_TABLESBYSERVERNUMBER lookup for the
                        // server. Each item's value is the table number, and its text is the name
                        // or number plus the optional detail.
                        unioResponse = UNIOMessage.REQUEST_MENU_SELECTTABLE;
                        unioResponse.MenuRequest.Title = "Select Table";
                        unioResponse.MenuRequest.MenuTypeTag = MENUTAG_TABLELIST;
                        unioResponse.MenuRequest.Formatting = UNIOMessage.Formatting.ALIGNLEFT | UNIOMessage.Formatting.BOLD;
                        unioResponse.Server = builder.TablePayRequest.Server;

                        TablePay.TablePayRequest tableRequest = new TablePay.TablePayRequest();
                        tableRequest.TerminalIPAddress = builder.TerminalIPAddress;
                        tableRequest.TerminalSerialNumber = builder.TerminalSerialNumber;
                        tableRequest.RequestType = TablePay.RequestTypes.QUERY_TABLESBYSERVERNUMBER;
                        tableRequest.Server = builder.TablePayRequest.Server;

                        TablePay.TablePayResponse tableResponse = RaiseRequestChecksByTable(tableRequest);

                        if (tableResponse.responseCode == TablePay.ResultCodes.None)
                        {
                            if (tableResponse.tables.Count > 0)
                            {
                                foreach (var table in tableResponse.tables)
                                {
                                    double tableTotal = 0;
                                    double.TryParse(table.tableTotal, out tableTotal);
                                    // Positive totals in cents are scaled for display, so 4550
                                    // shows as 45.50 in the detail suffix.
                                    if (tableTotal > 0)
                                    {
                                        tableTotal = tableTotal / 100;
                                    }
                                    string menuText = string.Empty;
                                    if (ShowTableNames)
                                    {
                                        menuText = table.tableName;
                                    }
                                    else
                                    {
                                        menuText = table.tableNumber;
                                    }

                                    if (ShowTableDetail)
                                    {
                                        menuText += string.Format(" ({0}/ {1})", table.checks.Count, tableTotal.ToString("F2"));
                                    }

                                    unioResponse.MenuRequest.Items.Add(new UNIOMessage.MenuDetail.MenuItem() { Text = menuText, Value = table.tableNumber });
                                }
                            }
                            else
                            {
                                ProcessPOSFailure(TablePay.ResultCodes.ERROR_NOTABLESFORSERVER, string.Empty, builder.TerminalIPAddress, builder.TerminalIPPort, ref unioResponse);
                                return;
                            }
                        }
                        else
                        {
                            ProcessPOSFailure(tableResponse.responseCode, tableResponse.responseText, builder.TerminalIPAddress, builder.TerminalIPPort, ref unioResponse);
                            return;
                        }
                    }
                }
                else if (string.IsNullOrWhiteSpace(builder.TablePayRequest.Check))
                {
                    if (EnterCheckNumberById)
                    {
                        // Typed check entry is used only when SelectCheckByEntry is set; the
                        // answer returns tagged CHECKNUMBER.
                        unioResponse = UNIOMessage.REQUEST_INPUT_CHECKNUMBER;
                        unioResponse.InputRequest.Message.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph()
                        {
                            Text = "Enter Check #"
                        });
                        unioResponse.InputRequest.InputValueTag = INPUTTAG_CHECKNUMBER;
                    }
                    else
                    {
                        // Check menu items list every check of every returned table. Each shows
                        // the check number and amount in the current culture's currency format,
                        // uses the check label as its title, and has the check number as its
                        // value.
                        unioResponse = UNIOMessage.REQUEST_MENU_SELECTCHECK;
                        unioResponse.MenuRequest.Title = "Select Check";
                        unioResponse.MenuRequest.MenuTypeTag = MENUTAG_CHECKLIST;
                        unioResponse.Server = builder.TablePayRequest.Server;
                        unioResponse.Table = builder.TablePayRequest.Table;
                        TablePay.TablePayRequest request = new TablePay.TablePayRequest();
                        request.TerminalIPAddress = builder.TerminalIPAddress;
                        request.TerminalSerialNumber = builder.TerminalSerialNumber;
                        request.RequestType = TablePay.RequestTypes.QUERY_CHECKSBYTABLENUMBER;
                        request.Server = builder.TablePayRequest.Server;
                        request.Table = builder.TablePayRequest.Table;
                        TablePay.TablePayResponse response = RaiseRequestChecksByTable(request);
                        if (response.tables.Count > 0)
                        {
                            foreach (var table in response.tables)
                            {
                                foreach (var check in table.checks)
                                {
                                    unioResponse.MenuRequest.Items.Add(new UNIOMessage.MenuDetail.MenuItem()
                                    {
                                        Text = string.Format("{0} - {1}", check.number, (Convert.ToDouble(check.amount) / 100).ToString("C")),
                                        Title = check.label,
                                        Value = check.number
                                    });
                                }
                            }
                        }
                        else
                        {
                            ProcessPOSFailure(TablePay.ResultCodes.ERROR_NOCHECKSFORSERVER, string.Empty, builder.TerminalIPAddress, builder.TerminalIPPort, ref unioResponse);
                            return;
                        }
                    }
                }

                // Only replies that carry an action are stamped with task id and address. After an
                // early return, the reply keeps the address and port that ProcessPOSFailure set.
                if (unioResponse != null && unioResponse.Action != UNIOMessage.ACTIONTYPES.None)
                {
                    unioResponse.TaskId = builder.TaskId;
                    unioResponse.TerminalIPAddress = builder.TerminalIPAddress;
                    unioResponse.TerminalIPPort = builder.TerminalIPPort;
                }

                #endregion
            }
        }

        /// <summary>
        /// Processes the input response.
        /// </summary>
        /// <param name="message">The message.</param>
        /// <param name="builder">The builder.</param>
        private void ProcessInputResponse(UNIOMessage message, TablePayRequestBuilder builder)
        {
            // Stores the terminal's answer according to the tag echoed in
            // InputRequest.InputValueTag, and ignores unknown tags. Nothing is validated here; an
            // empty answer leaves the field empty, so the next prompt asks for it again.
            switch (message.InputRequest.InputValueTag)
            {
                case INPUTTAG_CHECKNUMBER:
                    builder.TablePayRequest.Check = message.ResponseValue;
                    break;

                case INPUTTAG_SERVERNUMBER:
                    builder.TablePayRequest.Server = message.ResponseValue;
                    break;

                case INPUTTAG_TABLENUMBER:
                    builder.TablePayRequest.Table = message.ResponseValue;
                    break;

                case INPUTTAG_GIFTCARDNUMBER:
                    builder.GiftCardNumber = message.ResponseValue;
                    break;
            }
        }

        /// <summary>
        /// Processes the menu selection.
        /// </summary>
        /// <param name="message">The message.</param>
        /// <param name="builder">The builder.</param>
        private void ProcessMenuSelection(UNIOMessage message, TablePayRequestBuilder builder)
        {
            // Works like ProcessInputResponse for menus, keyed by MenuTypeTag. Setting
            // PaymentMethod or Check changes the builder's Status, which decides the next step in
            // ProcessNextRequiredTablePayBuilderAction.
            switch (message.MenuRequest.MenuTypeTag)
            {
                case MENUTAG_CHECKLIST:
                    builder.TablePayRequest.Check = message.ResponseValue;
                    break;

                case MENUTAG_PAYMENTMETHOD:
                    builder.PaymentMethod = message.ResponseValue;
                    break;

                case MENUTAG_TABLEORCHECK:
                    builder.SelectionByTableOrCheck = message.ResponseValue;
                    break;

                case MENUTAG_TABLELIST:
                    builder.TablePayRequest.Table = message.ResponseValue;
                    break;
            }
        }

        /// <summary>
        /// Processes the request cancel table pay payment.
        /// </summary>
        /// <param name="unioRequest">The unio request.</param>
        /// <param name="unioResponse">The unio response.</param>
        private void ProcessRequest_CancelTablePayPayment(UNIOMessage unioRequest, ref UNIOMessage unioResponse)
        {
            TablePayRequestBuilder builder = null;

            builder = GetBuilderByTerminalIp(unioRequest.TerminalIPAddress);

            // The cancel request starts from the builder's request XML, then server, table, check
            // and address are overwritten from the terminal's message. The XML must be read before
            // CancelRequest removes the builder below.
            TablePay.TablePayRequest cancelRequest = new TablePay.TablePayRequest()
            {
                Xml = builder.TablePayRequest.Xml
            };
            cancelRequest.TerminalSerialNumber = builder.TerminalSerialNumber;
            cancelRequest.Check = unioRequest.Check;
            cancelRequest.Server = unioRequest.Server;
            cancelRequest.Table = unioRequest.Table;
            cancelRequest.TerminalIPAddress = unioRequest.TerminalIPAddress;
            cancelRequest.RequestType = TablePay.RequestTypes.TRANSACTION_CANCEL;

            RaiseTablePayQuery(cancelRequest);
            // CancelRequest drops the builder and raises the cancelled event, and the terminal is
            // then told to reset.
            CancelRequest(cancelRequest.TerminalIPAddress, builder.TablePayRequest.TransactionToken);

            unioResponse.Action = UNIOMessage.ACTIONTYPES.RESET;
        }

        private void ProcessRequest_GetPOSReceiptForPrint(TablePayRequestBuilder builder, ref UNIOMessage response)
        {
            // Queues the POS receipt as a text print job, or shows Receipt not available when
            // GetPOSReceipt returns an empty string.
            string receipt = GetPOSReceipt(builder);
            if (!string.IsNullOrWhiteSpace(receipt))
            {
                response.PrintJobs.Add(new UNIOMessage.PrintJob()
                {
                    PrintDetail = receipt,
                    PrintJobType = UNIOMessage.PrintJob.PRINTJOBTYPES.TEXT
                });
            }
            else
            {
                response.UserMessage.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph() { Text = "Receipt not available" });
            }
        }

        /// <summary>
        /// Processes the request get receipt.
        /// </summary>
        /// <param name="unioRequest">The unio request.</param>
        /// <param name="unioResponse">The unio response.</param>
        private void ProcessRequest_GetReceipt(UNIOMessage unioRequest, ref UNIOMessage unioResponse)
        {
            // Works without a builder: server, table, check and serial number come straight from
            // the terminal's message.
            TablePay.TablePayRequest callPOSRequest = new TablePay.TablePayRequest();
            callPOSRequest.TerminalIPAddress = unioRequest.TerminalIPAddress;
            callPOSRequest.TerminalSerialNumber = unioRequest.TerminalSerialNumber;
            callPOSRequest.RequestType = TablePay.RequestTypes.queryReceipt;
            callPOSRequest.Check = unioRequest.Check;
            callPOSRequest.Server = unioRequest.Server;
            callPOSRequest.Table = unioRequest.Table;
            TablePay.TablePayResponse callPOSResponse = RaiseTablePayQuery(callPOSRequest);

            // OK is set only when a receipt is found. A clean answer without receipts leaves the
            // result type as it was, and an error code gives ERROR with Receipt not found.
            if (callPOSResponse.responseCode == TablePay.ResultCodes.None)
            {
                if (callPOSResponse.receipts.Count > 0)
                {
                    unioResponse.ResultType = UNIOMessage.ResultTypes.OK;
                    unioResponse.Receipts.Add(callPOSResponse.receipts[0]);
                }
                else if (callPOSResponse.tables.Count > 0 && callPOSResponse.tables[0].checks.Count > 0 && !string.IsNullOrWhiteSpace(callPOSResponse.tables[0].checks[0].receipt))
                {
                    unioResponse.ResultType = UNIOMessage.ResultTypes.OK;
                    unioResponse.Receipts.Add(callPOSResponse.tables[0].checks[0].receipt);
                }
            }
            else
            {
                unioResponse.ResultType = UNIOMessage.ResultTypes.ERROR;
                unioResponse.ResponseValue = "Receipt not found";
            }
        }

        /// <summary>
        /// Processes the request input response.
        /// </summary>
        /// <param name="unioRequest">The unio request.</param>
        /// <param name="unioResponse">The unio response.</param>
        private void ProcessRequest_InputResponse(UNIOMessage unioRequest, ref UNIOMessage unioResponse)
        {
        }

        /// <summary>
        /// Processes the request menu response.
        /// </summary>
        /// <param name="unioRequest">The unio request.</param>
        /// <param name="unioResponse">The unio response.</param>
        private void ProcessRequest_MenuResponse(UNIOMessage unioRequest, ref UNIOMessage unioResponse)
        {
            // Only a cancelled menu has an effect: the conversation is dropped and the terminal
            // reset, with no POS call. Other menu answers return the reply unchanged.
            if (unioRequest.ResultType == UNIOMessage.ResultTypes.CANCEL)
            {
                _requestBuilders.Remove(unioRequest.TerminalIPAddress);
                unioResponse.Action = UNIOMessage.ACTIONTYPES.RESET;
            }
        }

        /// <summary>
        /// Processes the request post payment.
        /// </summary>
        /// <param name="unioRequest">The unio request.</param>
        /// <param name="unioResponse">The unio response.</param>
        private void ProcessRequest_PostPayment(UNIOMessage unioRequest, ref UNIOMessage unioResponse)
        {
            // Terminal-driven payments are posted from the payment response inside the terminal's
            // message, with server, table and check taken from that message rather than from the
            // builder.
            TablePay.TablePayRequest callPosRequest = new TablePay.TablePayRequest()
            {
                RequestType = TablePay.RequestTypes.postPayment
            };

            callPosRequest.Check = unioRequest.Check;
            callPosRequest.Server = unioRequest.Server;
            callPosRequest.Table = unioRequest.Table;
            callPosRequest.TerminalIPAddress = unioRequest.TerminalIPAddress;
            callPosRequest.TerminalSerialNumber = unioRequest.TerminalSerialNumber;
            callPosRequest.PaymentResponse.DeSerializeXMLResponse(unioRequest.TransactionRequest.PaymentResponse.SerializeResponse());

            TablePay.TablePayResponse postPaymentResponse = RaiseSendTablePayTransactionRequest(callPosRequest);

            #region Get Terminal Ip

            TablePayRequestBuilder builder = null;
            // The builder is looked up after posting; the success and failure branches below use
            // its address and port.
            builder = GetBuilderByTerminalIp(callPosRequest.TerminalIPAddress);

            #endregion Get Terminal Ip

            #region Print Receipts
            if (postPaymentResponse.hasReceipts)
            {
                unioResponse.Receipts.AddRange(postPaymentResponse.receipts);
            }
            #endregion

            // Split: the reply asks the terminal for the next payment on the same check, using the
            // POS's new payment request.
            if (postPaymentResponse.responseCode == TablePay.ResultCodes.SUCCESS_CHECKSPLIT)
            {
                unioResponse.Action = UNIOMessage.ACTIONTYPES.PaymentRequest;
                unioResponse.Check = unioRequest.Check;
                unioResponse.Server = unioRequest.Server;
                unioResponse.Table = unioRequest.Table;

                unioResponse.TransactionRequest.IsTablePayTransaction = true;
                unioResponse.TransactionRequest.PaymentRequest.DeSerializeXMLRequest(postPaymentResponse.paymentRequest.SerializeRequest());
            }
            else if (postPaymentResponse.success || postPaymentResponse.responseCode == TablePay.ResultCodes.ERROR_TRANSACTIONCANCELLED)
            {
                #region Print POS Receipts

                // On success each POS receipt is also pushed to the terminal as its own Print
                // message, sent without waiting. These sends come before the half-second pause and
                // the final reply.
                if (postPaymentResponse.hasReceipts)
                {
                    foreach (string receipt in postPaymentResponse.receipts)
                    {
                        UNIOMessage message = new UNIOMessage();
                        message.TerminalIPAddress = builder.TerminalIPAddress;
                        message.TerminalIPPort = builder.TerminalIPPort;

                        message.Action = UNIOMessage.ACTIONTYPES.Print;
                        message.PrintRequest.Message.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph() { Text = receipt });

                        RaiseSendUnioMessageToTerminal(message, false);
                    }
                }

                #endregion Print POS Receipts

                Thread.Sleep(500);

                // More checks to pay keep the conversation going: a clean answer with
                // checksRemaining above 0, or a cancellation with more than 1. Example: a payment
                // with 2 checks remaining clears the check and prompts for the next one, keeping
                // server and table. A cancellation with 1 remaining ends with CancelTablePayTrans.
                if ((postPaymentResponse.responseCode == TablePay.ResultCodes.None && postPaymentResponse.checksRemaining > 0) ||
                     (postPaymentResponse.responseCode == TablePay.ResultCodes.ERROR_TRANSACTIONCANCELLED && postPaymentResponse.checksRemaining > 1))
                {
                    #region Go back to fork for split case
                    builder.TablePayRequest.Check = string.Empty;

                    ProcessNextRequiredTablePayBuilderAction(builder, ref unioResponse);

                    #endregion
                }
                else
                {
                    #region Send Ok to terminal

                    try
                    {
                        // A cancelled transaction is echoed back as CancelTablePayTrans; anything
                        // else reaching here is TransComplete, both addressed from the builder.
                        if (postPaymentResponse.responseCode == TablePay.ResultCodes.ERROR_TRANSACTIONCANCELLED)
                        {
                            unioResponse.Action = UNIOMessage.ACTIONTYPES.CancelTablePayTrans;
                            unioResponse.TerminalIPAddress = builder.TerminalIPAddress;
                            unioResponse.TerminalIPPort = builder.TerminalIPPort;
                        }
                        else
                        {
                            unioResponse.Action = UNIOMessage.ACTIONTYPES.TransComplete;
                            unioResponse.TerminalIPAddress = builder.TerminalIPAddress;
                            unioResponse.TerminalIPPort = builder.TerminalIPPort;
                        }
                    }
                    catch (Exception)
                    {
                        //Swallow the exception
                    }

                    #endregion Send Ok to terminal
                }
            }
            else
            {
                ProcessPOSFailure(postPaymentResponse.responseCode, postPaymentResponse.responseText, builder.TerminalIPAddress, builder.TerminalIPPort, ref unioResponse);
            }
        }

        /// <summary>
        /// The number of splits comes from the terminal's payment response. The reply is a new
        /// PaymentRequest for the same check, built from the POS's split answer. TerminalIPAddress
        /// is read from the reply, which ProcessRequestFromTerminal has already set to the
        /// request's address.
        /// </summary>
        private void ProcessRequest_SplitPayment(UNIOMessage unioRequest, ref UNIOMessage unioResponse)
        {
            TablePay.TablePayRequest postPaymentRequest = new TablePay.TablePayRequest()
            {
                TerminalIPAddress = unioResponse.TerminalIPAddress
            };

            postPaymentRequest.Check = unioRequest.Check;
            postPaymentRequest.Server = unioRequest.Server;
            postPaymentRequest.Table = unioRequest.Table;
            postPaymentRequest.TerminalSerialNumber = unioRequest.TerminalSerialNumber;
            postPaymentRequest.RequestType = TablePay.RequestTypes.TRANSACTION_SPLITCHECK;
            postPaymentRequest.NumberOfSplits = unioRequest.TransactionRequest.PaymentResponse.NumberOfSplits;
            TablePay.TablePayResponse splitCheckResponse = RaiseTablePayQuery(postPaymentRequest);

            unioResponse.Action = UNIOMessage.ACTIONTYPES.PaymentRequest;
            unioResponse.Check = unioRequest.Check;
            unioResponse.Server = unioRequest.Server;
            unioResponse.Table = unioRequest.Table;
            unioResponse.TerminalIPAddress = unioRequest.TerminalIPAddress;
            unioResponse.TransactionRequest.IsTablePayTransaction = true;
            unioResponse.TransactionRequest.PaymentRequest.DeSerializeXMLRequest(splitCheckResponse.paymentRequest.SerializeRequest());
        }

        /// <summary>
        /// Processes the request table pay.
        /// </summary>
        /// <param name="unioRequest">The unio request.</param>
        /// <param name="unioResponse">The unio response.</param>
        private void ProcessRequest_TablePay(UNIOMessageBase unioRequest, ref UNIOMessage unioResponse)
        {
            // A service StartTransaction creates a fresh builder with any server, table and check
            // the terminal supplied, while UNIOMessages update the existing builder. A next step
            // is computed only when a builder is held at the end.
            TablePayRequestBuilder builder = null;
            if (unioRequest is UNIOServiceRequest)
            {
                UNIOServiceRequest srvReq = (UNIOServiceRequest)unioRequest;
                switch (srvReq.ServiceRequestType_TablePay)
                {
                    case UNIOServiceRequest.ServiceRequestTypes_TablePay.StartTransaction:
                        StartRequest(unioRequest.TerminalIPAddress, unioRequest.TerminalIPPort, Guid.NewGuid(), DEFAULT_LANGUAGE);
                        builder = GetBuilderByTerminalIp(unioRequest.TerminalIPAddress);
                        if (!string.IsNullOrWhiteSpace(srvReq.TablePayTransactionParameters.Check))
                        {
                            builder.TablePayRequest.Check = srvReq.TablePayTransactionParameters.Check;
                        }
                        if (!string.IsNullOrWhiteSpace(srvReq.TablePayTransactionParameters.Server))
                        {
                            builder.TablePayRequest.Server = srvReq.TablePayTransactionParameters.Server;
                        }
                        if (!string.IsNullOrWhiteSpace(srvReq.TablePayTransactionParameters.Table))
                        {
                            builder.TablePayRequest.Table = srvReq.TablePayTransactionParameters.Table;
                        }
                        break;
                }
            }

            if (unioRequest is UNIOMessage)
            {
                UNIOMessage unioMessage = (UNIOMessage)unioRequest;
                // A cancelled answer first raises the cancelled event, which throws if nothing is
                // subscribed. It then drops the conversation and resets the terminal, returning
                // before any next step.
                if (unioMessage.ResultType == UNIOMessage.ResultTypes.CANCEL)
                {
                    RaiseTransactionCancelled(unioRequest.TerminalIPAddress);
                    _requestBuilders.Remove(unioMessage.TerminalIPAddress);
                    unioResponse.Action = UNIOMessage.ACTIONTYPES.RESET;
                    return;
                }
                else
                {
                    builder = GetBuilderByTerminalIp(unioRequest.TerminalIPAddress);
                    if (unioMessage.ResultType == UNIOMessage.ResultTypes.CANCEL)
                    {
                        builder.TablePayRequest.RequestType = TablePay.RequestTypes.QUEUE_CLEARQUEUE;
                        RaiseSendTablePayTransactionRequest(builder.TablePayRequest, true);

                        CancelRequest(unioMessage.TerminalIPAddress, unioMessage.TaskId);
                        builder = null;

                        RaiseResetUNIOTerminalConnection(unioMessage.TerminalIPAddress);
                    }
                    else
                    {
                        switch (unioMessage.Action)
                        {
                            default:
                                break;
                            case UNIOMessage.ACTIONTYPES.PaymentResponse:
                                break;
                            case UNIOMessage.ACTIONTYPES.CancelTablePayTrans:
                                CancelRequest(unioRequest.TerminalIPAddress, unioMessage.TaskId);
                                return;
                            case UNIOMessage.ACTIONTYPES.InputResponse:
                                ProcessInputResponse(unioMessage, builder);
                                break;
                            case UNIOMessage.ACTIONTYPES.MenuSelection:
                                ProcessMenuSelection(unioMessage, builder);
                                break;
                        }
                    }
                }
            }
            if (builder != null)
            {
                ProcessNextRequiredTablePayBuilderAction(builder, ref unioResponse);
            }
        }

        /// <summary>
        /// Fills a POS error reply: address and port are set and the result is POSERROR. The text
        /// is a fixed English message for each known code, or the POS's own text for any other
        /// code. The reply's action is left as it was.
        /// </summary>
        private void ProcessPOSFailure(TablePay.ResultCodes resultCode, string resultText, string terminalIp,
                                       int port, ref UNIOMessage response)
        {
            response.TerminalIPAddress = terminalIp;
            response.TerminalIPPort = port;
            response.ResultType = UNIOMessage.ResultTypes.POSERROR;

            switch (resultCode)
            {
                case TablePay.ResultCodes.ERROR_TERMINALNOTCONFIGURED:
                    response.ResponseValue = "Terminal is not configured";
                    break;

                case TablePay.ResultCodes.ERROR_CHECKLOCKED:
                    response.ResponseValue = "Check is currently locked";
                    break;

                case TablePay.ResultCodes.ERROR_CHECKNOTASSIGNEDTOSERVER:
                    response.ResponseValue = "Check requested belongs to another server";
                    break;

                case TablePay.ResultCodes.ERROR_CHECKNOTFOUND:
                    response.ResponseValue = "Check not found";
                    break;

                case TablePay.ResultCodes.ERROR_CHECKSETTLED:
                    response.ResponseValue = "Check already settled";
                    break;

                case TablePay.ResultCodes.ERROR_NOCHECKSFORSERVER:
                    response.ResponseValue = "No checks found for server";
                    break;

                case TablePay.ResultCodes.ERROR_NOCHECKSFORTABLE:
                    response.ResponseValue = "No checks for table";
                    break;

                case TablePay.ResultCodes.ERROR_NOTABLESFORSERVER:
                    response.ResponseValue = "No tables for server";
                    break;

                case TablePay.ResultCodes.ERROR_SERVERNOTFOUND:
                    response.ResponseValue = "Server not found";
                    break;

                case TablePay.ResultCodes.ERROR_TABLENOTASSIGNEDTOSERVER:
                    response.ResponseValue = "Table not assigned to server";
                    break;

                case TablePay.ResultCodes.ERROR_TABLENOTFOUND:
                    response.ResponseValue = "Table not found";
                    break;

                case TablePay.ResultCodes.ERROR_UNSPECIFIED:
                    response.ResponseValue = "Unknown error";
                    break;

                case TablePay.ResultCodes.ERROR_TABLEINUSE:
                    response.ResponseValue = "Table in use";
                    break;

                default:
                    response.ResponseValue = resultText;
                    break;
            }
        }

        private void ProcessGeneralPOSQuery(UNIOMessage message)
        {
            // Receipt lookups are sent through RaiseSendTablePayTransactionRequest with the
            // message's check, table and server. Only the receipt on the first check of the first
            // table is used.
            TablePay.TablePayRequest tablePayRequest = new TablePay.TablePayRequest();
            UNIOMessage responseMessage = new UNIOMessage()
            {
                TerminalIPAddress = message.TerminalIPAddress,
                TerminalIPPort = message.TerminalIPPort
            };

            switch (message.Action)
            {
                case UNIOMessage.ACTIONTYPES.PrintReceipt:
                case UNIOMessage.ACTIONTYPES.GetReceipt:
                    tablePayRequest.TerminalIPAddress = message.TerminalIPAddress;
                    tablePayRequest.RequestType = TablePay.RequestTypes.queryReceipt;
                    tablePayRequest.Check = message.Check;
                    tablePayRequest.Table = message.Table;
                    tablePayRequest.Server = message.Server;
                    TablePay.TablePayResponse response = RaiseSendTablePayTransactionRequest(tablePayRequest);
                    ca.renvolia.POS.POSTable table = response.tables.FirstOrDefault();
                    ca.renvolia.POS.POSCheck check = table == null ? null : table.checks.FirstOrDefault();
                    string receipt = check == null ? string.Empty : check.receipt;
                    // For a receipt that is present, GetReceipt returns it in Receipts, while
                    // PrintReceipt asks the terminal to print it. No receipt gives POSERROR, for
                    // example Receipt not found for Check 345.
                    if (!string.IsNullOrWhiteSpace(receipt))
                    {
                        if (message.Action == UNIOMessage.ACTIONTYPES.GetReceipt)
                        {
                            responseMessage.TerminalIPAddress = message.TerminalIPAddress;
                            responseMessage.ResultType = UNIOMessage.ResultTypes.OK;
                            responseMessage.Action = UNIOMessage.ACTIONTYPES.GetReceipt;
                            responseMessage.Receipts.Add(receipt);
                        }
                        else
                        {
                            responseMessage.TerminalIPAddress = message.TerminalIPAddress;
                            responseMessage.ResultType = UNIOMessage.ResultTypes.OK;
                            responseMessage.Action = UNIOMessage.ACTIONTYPES.Print;
                            responseMessage.PrintRequest.Message.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph() { Text = receipt });
                        }
                    }
                    else
                    {
                        responseMessage.ResultType = UNIOMessage.ResultTypes.POSERROR;
                        responseMessage.ResponseValue = string.Format("Receipt not found for Check {0}", message.Check);
                    }
                    break;

                default:
                    responseMessage.ResultType = UNIOMessage.ResultTypes.ERROR;
                    responseMessage.ResponseValue = string.Format("Unknown ACTION => {0}", message.Action.ToString());
                    break;
            }

            // The answer is pushed with the default waitForResponse of true, unlike the other
            // sends in this class.
            RaiseSendUnioMessageToTerminal(responseMessage);
        }

        private void StartRequest(string terminalIpAddress, int terminalIPPort, Guid taskId, string language)
        {
            // Removing the old entry first lets Add below succeed when the terminal already had a
            // conversation; the old state is discarded, not merged.
            if (_requestBuilders.ContainsKey(terminalIpAddress))
            {
                _requestBuilders.Remove(terminalIpAddress);
            }

            TablePayRequestBuilder builder = new TablePayRequestBuilder()
            {
                TaskId = taskId,
                TerminalIPAddress = terminalIpAddress,
                TerminalIPPort = terminalIPPort
            };
            builder.TablePayRequest.TerminalIPAddress = terminalIpAddress;
            // The language falls back to DEFAULT_LANGUAGE when blank, and the Language setter
            // trims and lowercases it, so a passed value of FR with surrounding spaces is stored
            // as fr.
            builder.TablePayRequest.RequestType = TablePay.RequestTypes.TRANSACTION_BEGIN;
            builder.Language = !string.IsNullOrWhiteSpace(language) ? language : DEFAULT_LANGUAGE;

            _requestBuilders.Add(terminalIpAddress, builder);
        }

        #endregion Private methods

        #region Nested type: TablePayRequestBuilder
        /// <summary>
        /// Per-terminal conversation state: the server, table, check, method and amounts chosen so
        /// far, the current screen step, and the payment request and response objects exchanged
        /// with the POS and the payment app.
        /// </summary>
        internal class TablePayRequestBuilder
        {
            #region Enums

            /// <summary>
            /// Steps of the app flow. NewRequest is the enum's default value, so a builder created
            /// by StartRequest starts there.
            /// </summary>
            public enum RequestActions
            {
                NewRequest,
                ServerTableCheck,
                TableList,
                CheckList,
                ConfirmReceiptPrint,
                PaymentMethod,
                EqualSplit,
                Payment,
                PaymentPosted,
                CheckOptions,
                ViewReceipt,
                CustomerConfirmAmount,
                CustomerEnterTip,
                CustomerConfirmAmountAndTip
            }

            /// <summary>
            /// Used only by the terminal-driven flow; GetStatus derives it from the method and
            /// check.
            /// </summary>
            public enum Statuses
            {
                Building,
                RequiresPaymentMethod,
                ReadyForPayment
            }

            #endregion Enums

            #region Static Fields

            public const string PAYMENTMETHOD_CASH = "CASH";
            public const string PAYMENTMETHOD_CHECK = "CHECK";
            public const string PAYMENTMETHOD_CREDITDEBIT = "CRDB";

            #endregion Static Fields

            #region Fields

            /// <summary>
            /// Amount in cents. Zero means not chosen yet and is replaced by the POS balance, and a
            /// negative value marks a refund.
            /// </summary>
            private int _amountToPay = 0;
            /// <summary>
            /// Set once when the builder is constructed and exposed read-only.
            /// </summary>
            private DateTime _createdOn = DateTime.Now;
            private UNIOMessage _currentRequest = null;
            private RequestActions _currentRequestAction;
            /// <summary>
            /// Initialized directly, bypassing the trimming and lowercasing setter.
            /// </summary>
            private string _language = DEFAULT_LANGUAGE;
            private string _paymentMethod = string.Empty;
            private ZenbeVia.ProcessorResponseParam _paymentResponse = new ZenbeVia.ProcessorResponseParam();
            private ZenbeVia.ProcessorRequestParamCrDB _paymentRequest = new ZenbeVia.ProcessorRequestParamCrDB();
            private string _selectionByTableOrCheck = string.Empty;
            private string _terminalIPAddress;

            private int _terminalIPPort;
            /// <summary>
            /// The POS request the conversation builds up. Its Server, Table and Check are the
            /// selections that the screens read, prefill and clear.
            /// </summary>
            private TablePay.TablePayRequest _tablePayRequest = new TablePay.TablePayRequest();
            private Guid _taskId = Guid.Empty;
            private string _terminalSerialNumber = string.Empty;

            #endregion Fields

            #region Properties

            public int AmountToPay
            {
                get
                {
                    return _amountToPay;
                }
                set
                {
                    _amountToPay = value;
                }
            }

            public DateTime CreatedOn
            {
                get
                {
                    return _createdOn;
                }
            }

            public UNIOMessage CurrentRequest
            {
                get
                {
                    return _currentRequest;
                }
                set
                {
                    _currentRequest = value;
                }
            }

            public RequestActions CurrentRequestAction
            {
                get
                {
                    return _currentRequestAction;
                }
                set
                {
                    _currentRequestAction = value;
                }
            }

            public string Language
            {
                get
                {
                    return _language;
                }
                set
                {
                    // Trims and lowercases the value, so callers can compare with fr directly.
                    // ToLower uses the current culture.
                    _language = value.Trim().ToLower();
                }
            }

            public string PaymentMethod
            {
                get
                {
                    return _paymentMethod;
                }
                set
                {
                    _paymentMethod = value;
                }
            }

            /// <summary>
            /// App_ProcessPostPayment sets both on ERROR_TABLEINUSE. The builder is discarded once
            /// the failure screen is shown, so nothing resets them.
            /// </summary>
            public bool PostPaymentFailure
            {
                get;
                set;
            }

            public bool TableInUse
            {
                get;
                set;
            }

            public ZenbeVia.ProcessorResponseParam PaymentResponse
            {
                get
                {
                    return _paymentResponse;
                }
                set
                {
                    _paymentResponse = value;
                }
            }

            public ZenbeVia.ProcessorRequestParamCrDB PaymentRequest
            {
                get
                {
                    return _paymentRequest;
                }
                set
                {
                    _paymentRequest = value;
                }
            }

            public string SelectionByTableOrCheck
            {
                get
                {
                    return _selectionByTableOrCheck;
                }
                set
                {
                    _selectionByTableOrCheck = value;
                }
            }

            /// <summary>
            /// Recomputed on every read from PaymentMethod and the request's Check.
            /// </summary>
            public Statuses Status
            {
                get
                {
                    return GetStatus();
                }
            }

            public TablePay.TablePayRequest TablePayRequest
            {
                get
                {
                    return _tablePayRequest;
                }
                set
                {
                    _tablePayRequest = value;
                }
            }

            public Guid TaskId
            {
                get
                {
                    return _taskId;
                }
                set
                {
                    _taskId = value;
                }
            }

            public string TerminalIPAddress
            {
                get
                {
                    return _terminalIPAddress;
                }
                set
                {
                    _terminalIPAddress = value;
                }
            }

            public int TerminalIPPort
            {
                get
                {
                    return _terminalIPPort;
                }
                set
                {
                    _terminalIPPort = value;
                }
            }

            public string TerminalSerialNumber
            {
                get
                {
                    return _terminalSerialNumber;
                }
                set
                {
                    _terminalSerialNumber = value;
                }
            }


            /// <summary>
            /// Tip in cents, where 0 means no tip. It is set by the tip options or tip entry,
            /// cleared when the customer declines, and cleared after each gift card attempt.
            /// </summary>
            public int TipAmount
            {
                get;
                set;
            }

            /// <summary>
            /// Starts empty. It is cleared again when a scan is requested and each time the payment
            /// method screen is built.
            /// </summary>
            public string GiftCardNumber
            {
                get;
                set;
            } = string.Empty;


            #endregion Properties

            #region Public Methods

            /// <summary>
            /// Full payment posted: amount, method and check are cleared and the step becomes
            /// PaymentPosted. With the check cleared, the next POS lookup asks about the server and
            /// table only, so the next call can tell whether other checks remain.
            /// </summary>
            public void PaymentComplete()
            {
                this.AmountToPay = 0;
                this.CurrentRequestAction = TablePayRequestBuilder.RequestActions.PaymentPosted;
                this.PaymentMethod = string.Empty;
                this.TablePayRequest.Check = string.Empty;
            }

            /// <summary>
            /// Split part posted: like PaymentComplete, but the check is kept so the remaining
            /// splits stay on the same check.
            /// </summary>
            public void PaymentSplitComplete()
            {
                this.AmountToPay = 0;
                this.CurrentRequestAction = TablePayRequestBuilder.RequestActions.PaymentPosted;
                this.PaymentMethod = string.Empty;
            }

            #endregion Public Methods

            #region Private Methods

            /// <summary>
            /// A chosen method takes precedence, so ReadyForPayment is returned even without a
            /// check. A check alone gives RequiresPaymentMethod; otherwise the conversation is
            /// still Building.
            /// </summary>
            private Statuses GetStatus()
            {
                if (!string.IsNullOrWhiteSpace(this.PaymentMethod))
                {
                    return Statuses.ReadyForPayment;
                }
                else if (!string.IsNullOrWhiteSpace(this.TablePayRequest.Check))
                {
                    return Statuses.RequiresPaymentMethod;
                }
                return Statuses.Building;
            }

            #endregion Private Methods
        }
        #endregion Nested type: TablePayRequestBuilder
    }
}
