using System;
using System.Net.Sockets;
using System.Text;
using PayLTool;
using ZenbeVia;

namespace BelriRen
{
    /// <summary>
    /// Base of every converter. The listener hands each POS message to cMsgListener_MessageProcessor:
    /// FromInputMessage turns it into a &lt;TRANS&gt; request, which is sent to the service
    /// (RenvoliaHost:RenvoliaPort), and ToOutputMessage turns the service's reply into the POS's
    /// format. A message that FromInputMessage answers itself (anything but a &lt;TRANS&gt;
    /// request) goes straight to ToOutputMessage. A converter that throws gives the exception's
    /// message as the reply.
    /// </summary>
    abstract class AbstractConverter
    {
        /// <summary>How long the service may take to answer a request (ms).</summary>
        internal const int SERVICE_TIMEOUT = 130000;

        protected string m_strPm3Host = string.Empty;
        protected int m_intPm3Port;

        public AbstractConverter()
        {
        }

        public AbstractConverter(string Pm3host, int Pm3Port)
        {
            m_strPm3Host = Pm3host;
            m_intPm3Port = Pm3Port;
        }

        public abstract string InputMsgStartIndicator { get; set; }
        public abstract string InputMsgEndIndicator { get; set; }
        public abstract string OutputMsgStartIndicator { get; set; }
        public abstract string OutputMsgEndIndicator { get; set; }
        public abstract string TimeOutError { get; set; }

        public virtual Encoding ClientEncoding
        {
            get { return Encoding.ASCII; }
        }

        public abstract string FromInputMessage(string MsgReq, ref RoutingInfo ClInfo, ref string OrigAmt);
        public abstract string ToOutputMessage(string Paymt3Msg, RoutingInfo ClInfo, string OrigAmt);

        public void cMsgListener_MessageProcessor(object sender, MsgDataEvent e)
        {
            if (e.EventType != MsgDataEvent.MsgType.Data)
            {
                PayLLogger.WriteLog(e.EventType == MsgDataEvent.MsgType.Error ? PayLLogger.LogType.ErrorLog : PayLLogger.LogType.DebugLog,
                    e.EventType.ToString() + ": " + e.MsgValue);
                return;
            }

            RoutingInfo clInfo = new RoutingInfo();
            clInfo.SourceIP = e.SourceIP ?? string.Empty;
            string strOrigAmt = string.Empty;
            try
            {
                PayLLogger.WriteDebugMsg("POS request from " + clInfo.SourceIP + ": " + e.MsgValue);
                string strRequest = FromInputMessage(e.MsgValue, ref clInfo, ref strOrigAmt);
                string strReply = strRequest;
                if (strRequest.StartsWith("<TRANS>", StringComparison.OrdinalIgnoreCase))
                {
                    strReply = SendToService(strRequest);
                }
                e.ResponseValue = ToOutputMessage(strReply, clInfo, strOrigAmt);
            }
            catch (SocketException ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ErrorLog, "Service " + m_strPm3Host + ":" + m_intPm3Port + ": " + ex.Message);
                e.ResponseValue = TimeOutError;
            }
            catch (Exception ex)
            {
                e.ResponseValue = ex.Message;
            }
            PayLLogger.WriteDebugMsg("POS reply to " + clInfo.SourceIP + ": " + e.ResponseValue);
        }

        /// <summary>Sends a &lt;TRANS&gt; request to the service and returns its reply.</summary>
        protected string SendToService(string strTrans)
        {
            MsgClient client = new MsgClient(m_strPm3Host, m_intPm3Port);
            PayLLogger.WriteDebugMsg("To service: " + strTrans);
            client.SendRequest(strTrans, SERVICE_TIMEOUT);
            PayLLogger.WriteDebugMsg("From service: " + client.TransResponse);
            return client.TransResponse;
        }
    }
}
