/*
 * Routes messages arriving from terminals, and holds per-app enabled flags plus a queue that keeps
 * at most one waiting request per terminal IP address. QueueExternalRequestForTerminal stores a
 * request under the terminal's address and raises the pending-notice event. A later
 * GetRequestPending action from that address makes ProcessRequestFromTerminal hand the stored
 * request back and remove it. Other actions are dispatched by app id to events that a subscriber
 * must handle, otherwise the Raise methods throw NotImplementedException. AppConfiguration replies
 * carry the static default language and list TablePay only when it is enabled.
 */
using System;
using System.Collections.Generic;


namespace ca.renvolia.UNIO
{
    internal class UNIOAppController : UNIOBase
    {
        /// <summary>
        /// ProcessRequestFromTerminal compares these against request.AppId.ToString().ToUpper(), so
        /// they must stay in upper case for the switch cases to match.
        /// </summary>
        internal const string __APP_ID_LOYALTY = "9236404D-604C-4E8A-8086-7593170A7008";
        internal const string __APP_ID_SEMIINTEGRATED = "DE949E83-5EA6-43C2-8B0C-039DD00B57F7";
        internal const string __APP_ID_TABLEPAY = "47BD6E6A-484C-46EC-A7FF-075FA90D9FD8";
        internal const string __APP_ID_UNKNOWN = "00000000-0000-0000-0000-000000000000";

        /// <summary>
        /// Static, so one value is shared by every instance and copied into each AppConfiguration
        /// response.
        /// </summary>
        internal static string DefaultLanguage = "en";

        public event SendPendingRequestNoticeToTerminal OnSendPendingRequestNoticeToTerminal;
        /// <summary>
        /// The handler's boolean result decides whether QueueExternalRequestForTerminal keeps the
        /// queued request. With several subscribers, C# returns only the last handler's value.
        /// </summary>
        internal virtual bool RaiseSendPendingRequestNoticeToTerminal(UNIOMessage request)
        {
            if (OnSendPendingRequestNoticeToTerminal != null)
            {
                return OnSendPendingRequestNoticeToTerminal(request);
            }
            else
            {
                throw new NotImplementedException("Processor must subscribe to UnioProcessorTerminalConnector.OnSendPendingRequestNoticeToTerminal");
            }
        }
        public delegate bool SendPendingRequestNoticeToTerminal(UNIOMessage request);

        public event ReceiveUnioSemiIntegratedRequestFromTerminal OnReceiveUnioSemiIntegratedRequestFromTerminal;
        /// <summary>
        /// The response is passed by ref so a handler can replace it outright rather than only
        /// filling fields. A replacement drops the terminal address and port that
        /// ProcessRequestFromTerminal copied in.
        /// </summary>
        internal virtual void RaiseReceiveUnioSemiIntegratedRequestFromTerminal(UNIOMessage request, ref UNIOMessage response)
        {
            if (OnReceiveUnioSemiIntegratedRequestFromTerminal != null)
            {
                OnReceiveUnioSemiIntegratedRequestFromTerminal(request, ref response);
            }
            else
            {
                throw new NotImplementedException("Processor must subscribe to UnioProcessorTerminalConnector.OnReceiveUnioSemiIntegratedRequestFromTerminal");
            }
        }
        public delegate void ReceiveUnioSemiIntegratedRequestFromTerminal(UNIOMessage request, ref UNIOMessage response);

        public event ReceiveUnioTablePayRequestFromTerminal OnReceiveUnioTablePayRequestFromTerminal;
        internal virtual void RaiseReceiveUnioTablePayRequestFromTerminal(UNIOMessage request, ref UNIOMessage response)
        {
            if (OnReceiveUnioTablePayRequestFromTerminal != null)
            {
                OnReceiveUnioTablePayRequestFromTerminal(request, ref response);
            }
            else
            {
                throw new NotImplementedException("Processor must subscribe to UnioProcessorTerminalConnector.OnReceiveUnioTablePayRequestFromTerminal");
            }
        }
        public delegate void ReceiveUnioTablePayRequestFromTerminal(UNIOMessage request, ref UNIOMessage response);

        /// <summary>
        /// Ids never passed to SetAppStatus count as disabled, so an app is enabled only after an
        /// explicit true.
        /// </summary>
        public bool IsAppEnabled(string appId)
        {
            return ((_appEnabledState.ContainsKey(appId)) && (_appEnabledState[appId]));
        }

        /// <summary>
        /// Returns false without queuing when the address is blank or a request is already waiting
        /// for that address, so the first request stays in place. If the notice handler returns
        /// false, the entry is removed again so the same address can be queued later.
        /// </summary>
        internal bool QueueExternalRequestForTerminal(UNIOMessage request)
        {
            bool isProcessed = false;
            if (
                (!String.IsNullOrWhiteSpace(request.TerminalIPAddress)) &&
                (!_externalRequestQueue.ContainsKey(request.TerminalIPAddress))
                )
            {
                _externalRequestQueue.Add(request.TerminalIPAddress, request);
                UNIOMessage requestPendingNotification = UNIOMessage.REQUEST_REQUESTPENDING;
                requestPendingNotification.TerminalIPAddress = request.TerminalIPAddress;
                requestPendingNotification.TerminalIPPort = request.TerminalIPPort;
                isProcessed = RaiseSendPendingRequestNoticeToTerminal(requestPendingNotification);
                if (!isProcessed)
                {
                    _externalRequestQueue.Remove(request.TerminalIPAddress);
                }
            }
            return isProcessed;
        }
        /// <summary>
        /// Keyed by IP address alone, with the port not part of the key, so two terminals sharing
        /// an address share one slot.
        /// </summary>
        private Dictionary<string, UNIOMessage> _externalRequestQueue = new Dictionary<string, UNIOMessage>();

        /// <summary>
        /// Adds or overwrites, so repeated calls for the same id simply keep the latest flag.
        /// </summary>
        public void SetAppStatus(string appId, bool isEnabled)
        {
            if (_appEnabledState.ContainsKey(appId))
            {
                _appEnabledState[appId] = isEnabled;
            }
            else
            {
                _appEnabledState.Add(appId, isEnabled);
            }
        }

        private Dictionary<string, bool> _appEnabledState = new Dictionary<string, bool>();

        internal UNIOMessage ProcessRequestFromTerminal(UNIOMessage request)
        {
            // Every reply starts with the caller's address and port so the transport can route it
            // back.
            UNIOMessage response = new UNIOMessage();
            response.TerminalIPAddress = request.TerminalIPAddress;
            response.TerminalIPPort = request.TerminalIPPort;

            if (request.Action == UNIOMessage.ACTIONTYPES.AppConfiguration)
            {
                ProcessRequest_AppConfiguration(request, ref response);
            }
            else if (request.Action == UNIOMessage.ACTIONTYPES.GetRequestPending)
            {
                if (_externalRequestQueue.ContainsKey(request.TerminalIPAddress))
                {
                    // The stored request itself becomes the reply, and removing it means it is
                    // delivered only once.
                    response = _externalRequestQueue[request.TerminalIPAddress];
                    _externalRequestQueue.Remove(request.TerminalIPAddress);
                }
                else
                {
                    // When nothing is queued, the terminal gets a RESET action with an explanatory
                    // paragraph instead of an empty reply.
                    response.Action = UNIOMessage.ACTIONTYPES.RESET;
                    response.UserMessage.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph { Text = "No pending requests for this terminal" });
                }
            }
            else
            {
                switch (request.AppId.ToString().ToUpper())
                {
                    // A loyalty id reaches no handler, so the reply carries only the copied
                    // address and port.
                    case __APP_ID_LOYALTY:
                        break;
                    case __APP_ID_SEMIINTEGRATED:
                        RaiseReceiveUnioSemiIntegratedRequestFromTerminal(request, ref response);
                        break;
                    case __APP_ID_TABLEPAY:
                        RaiseReceiveUnioTablePayRequestFromTerminal(request, ref response);
                        break;
                    default:
                        // Any id matching none of the constants is answered with a CANCEL result.
                        response.ResultType = UNIOMessage.ResultTypes.CANCEL;
                        break;
                }
            }
            return response;
        }

        /// <summary>
        /// The request argument is not read; the reply depends only on the static language and the
        /// enabled flags.
        /// </summary>
        private void ProcessRequest_AppConfiguration(UNIOMessage unioRequest, ref UNIOMessage unioResponse)
        {
            unioResponse.DefaultLanguage = DefaultLanguage;

            if (IsAppEnabled(__APP_ID_TABLEPAY))
            {
                unioResponse.Applications.ApplicationIds.Add(__APP_ID_TABLEPAY, "TablePay");
            }
        }

    }
}
