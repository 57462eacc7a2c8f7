/*
 * Defines flat records that are written as tag-delimited text by plain string concatenation and
 * read back by a case-insensitive, first-match tag lookup, plus a TCP listener that accepts client
 * connections. Every reader shares MsgTool.GetXMLTagValue, so a tag missing from the input yields
 * string.Empty rather than null. MsgSvr.Listen4Request first locates Renvolia.ini and reads
 * heartbeat and conversion settings from it with the same lookup. It then optionally loads a
 * certificate, starts listening and polls for connections until StopListening is set. Each
 * accepted client may get an acknowledgement on its raw socket and is then handed to a new
 * MirenoSvcToProcessorComm, together with the framing settings and RaiseMsgEvent, which carries
 * status and error messages to MessageProcessor subscribers.
 */
using System;
using System.Text;
using System.ComponentModel;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.IO;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using System.Reflection;

namespace ZenbeVia
{
    /// <summary>
    /// Card and terminal fields held as strings; SerializeToXML and DeSerializeXML map each field
    /// to a tag of the same name.
    /// </summary>
    public struct ProcessorRequestParamCrDBCustomParam
    {
        public string CardNum;
        public string ExpDate;
        public string Track2Data;
        public string CardMemberName;
        public string ChargeType;
        public string ProcessorID;
        public string ProcMerchantID;
        public string UserID;
        public string Password;
        public string RegisterID;
        public string TerminalUsageAuthKey;
        public string TerminalUsageAuthKey2;
        public string TerminalTransCounter;

        /// <summary>
        /// Concatenates all thirteen elements in a fixed order with no enclosing root element; a
        /// null or empty field yields an empty element such as &lt;ExpDate&gt;&lt;/ExpDate&gt;, and
        /// values are written exactly as they are.
        /// </summary>
        public string SerializeToXML()
        {
            string strXML = "";
            strXML = "";
            strXML = strXML + "<CardNum>" + (string.IsNullOrEmpty(this.CardNum) ? string.Empty : this.CardNum.ToString()) + "</CardNum>" +
            "<ExpDate>" + (string.IsNullOrEmpty(this.ExpDate) ? string.Empty : this.ExpDate.ToString()) + "</ExpDate>" +
            "<Track2Data>" + (string.IsNullOrEmpty(this.Track2Data) ? string.Empty : this.Track2Data.ToString()) + "</Track2Data>" +
            "<CardMemberName>" + (string.IsNullOrEmpty(this.CardMemberName) ? string.Empty : this.CardMemberName.ToString()) + "</CardMemberName>" +
            "<ChargeType>" + (string.IsNullOrEmpty(this.ChargeType) ? string.Empty : this.ChargeType.ToString()) + "</ChargeType>" +
            "<ProcessorID>" + (string.IsNullOrEmpty(this.ProcessorID) ? string.Empty : this.ProcessorID.ToString()) + "</ProcessorID>" +
            "<ProcMerchantID>" + (string.IsNullOrEmpty(this.ProcMerchantID) ? string.Empty : this.ProcMerchantID.ToString()) + "</ProcMerchantID>" +
            "<UserID>" + (string.IsNullOrEmpty(this.UserID) ? string.Empty : this.UserID.ToString()) + "</UserID>" +
            "<Password>" + (string.IsNullOrEmpty(this.Password) ? string.Empty : this.Password.ToString()) + "</Password>" +
            "<RegisterID>" + (string.IsNullOrEmpty(this.RegisterID) ? string.Empty : this.RegisterID.ToString()) + "</RegisterID>" +
            "<TerminalUsageAuthKey>" + (string.IsNullOrEmpty(this.TerminalUsageAuthKey) ? string.Empty : this.TerminalUsageAuthKey.ToString()) + "</TerminalUsageAuthKey>" +
            "<TerminalUsageAuthKey2>" + (string.IsNullOrEmpty(this.TerminalUsageAuthKey2) ? string.Empty : this.TerminalUsageAuthKey2.ToString()) + "</TerminalUsageAuthKey2>" +
            "<TerminalTransCounter>" + (string.IsNullOrEmpty(this.TerminalTransCounter) ? string.Empty : this.TerminalTransCounter.ToString()) + "</TerminalTransCounter>";
            return strXML;
        }

        /// <summary>
        /// Overwrites every field from Param, so a tag absent from the input sets its field to
        /// string.Empty, and a null field that went through SerializeToXML comes back as
        /// string.Empty. TerminalUsageAuthKey does not pick up the TerminalUsageAuthKey2 element,
        /// because the lookup includes the closing '&gt;' of the tag. A null Param throws inside
        /// the lookup.
        /// </summary>
        public void DeSerializeXML(String Param)
        {
            this.CardNum = MsgTool.GetXMLTagValue(Param, "CardNum");
            this.ExpDate = MsgTool.GetXMLTagValue(Param, "ExpDate");
            this.Track2Data = MsgTool.GetXMLTagValue(Param, "Track2Data");
            this.CardMemberName = MsgTool.GetXMLTagValue(Param, "CardMemberName");
            this.ChargeType = MsgTool.GetXMLTagValue(Param, "ChargeType");
            this.ProcessorID = MsgTool.GetXMLTagValue(Param, "ProcessorID");
            this.ProcMerchantID = MsgTool.GetXMLTagValue(Param, "ProcMerchantID");
            this.UserID = MsgTool.GetXMLTagValue(Param, "UserID");
            this.Password = MsgTool.GetXMLTagValue(Param, "Password");
            this.RegisterID = MsgTool.GetXMLTagValue(Param, "RegisterID");
            this.TerminalUsageAuthKey = MsgTool.GetXMLTagValue(Param, "TerminalUsageAuthKey");
            this.TerminalUsageAuthKey2 = MsgTool.GetXMLTagValue(Param, "TerminalUsageAuthKey2");
            this.TerminalTransCounter = MsgTool.GetXMLTagValue(Param, "TerminalTransCounter");
        }
    }

    /// <summary>
    /// Title, Items and Choice as plain strings, with the same empty-element and missing-tag
    /// behaviour as ProcessorRequestParamCrDBCustomParam.
    /// </summary>
    public struct ProcessorRequestParamMenu
    {
        public string Title;
        public string Items;
        public string Choice;

        public string SerializeToXML()
        {
            string strXML = "";
            strXML = "" + "<Title>" + (string.IsNullOrEmpty(this.Title) ? string.Empty : this.Title.ToString()) + "</Title>" +
            "<Items>" + (string.IsNullOrEmpty(this.Items) ? string.Empty : this.Items.ToString()) + "</Items>" +
            "<Choice>" + (string.IsNullOrEmpty(this.Choice) ? string.Empty : this.Choice.ToString()) + "</Choice>";
            return strXML;
        }

        public void DeSerializeXML(String Param)
        {
            this.Title = MsgTool.GetXMLTagValue(Param, "Title");
            this.Items = MsgTool.GetXMLTagValue(Param, "Items");
            this.Choice = MsgTool.GetXMLTagValue(Param, "Choice");
        }
    }

    /// <summary>
    /// Holds the one tag lookup used by every reader here and by Listen4Request to read the
    /// settings file.
    /// </summary>
    public static class MsgTool
    {
        /// <summary>
        /// Finds the first opening tag and the first closing tag anywhere in XMLText, ignoring
        /// case, and returns the text between them. Example: for
        /// "&lt;x&gt;&lt;CardNum&gt;123&lt;/CardNum&gt;" and "cardnum", s is 3 and the value starts
        /// at 3 + 7 + 2 = 12; e is 15, so 15 - 12 = 3 characters give "123". Self-closing tags and
        /// tags carrying attributes are not matched. A null XMLText or strTagName throws
        /// NullReferenceException.
        /// </summary>
        public static string GetXMLTagValue(string XMLText, string strTagName)
        {
            int s = 0;
            int e = 0;

            s = XMLText.ToUpper().IndexOf("<" + strTagName.ToUpper() + ">");
            if (s >= 0)
            {
                e = XMLText.ToUpper().IndexOf("</" + strTagName.ToUpper() + ">");
                // Requiring e > s means a closing tag placed before the opening one gives
                // string.Empty. Example: in "</A><A>v</A>", s is 4 but the first "</A>" is at 0.
                // With nested elements of the same name, the first closing tag ends the value.
                if (e > s)
                {
                    // The 2 covers the '<' and '>' around the tag name; the indexes come from the
                    // upper-cased copy, but the substring is cut from the original text so the
                    // value keeps its case.
                    return XMLText.Substring(s + strTagName.Length + 2, e - (s + strTagName.Length + 2));
                }
            }
            return string.Empty;
        }
    }
    /// <summary>
    /// Result fields read from a response whose tag names differ from the field names, e.g.
    /// ProcessedAmount fills Amount and TransRespCode fills ResponseCode.
    /// </summary>
    public struct RenvoliaResponse
    {
        public string PaylinqTransID;
        public string ResponseCode;
        public string ResponseMessage;
        public string ProviderTrans;
        public string HostResponseCode;
        public string Amount;
        public string CardNo;
        public string CardExp;
        public string CustomerName;
        public string EMVAC;
        public string EMVTvr;
        public string EMVAid;
        public string EMVTsi;
        public string EMVAtc;
        public string EMVAppLabel;
        public string EMVName;
        public string EMVIad;
        public string CardEntry;
        public string CardType;
        public string Surcharge;
        public string Tip;
        public string ReferenceNumber;

        /// <summary>
        /// Overwrites every field, and any tag not present leaves string.Empty. Matching ignores
        /// case, so "EmvTvr" also finds &lt;EMVTVR&gt; and "cardentrymode" finds
        /// &lt;CardEntryMode&gt;. Each tag is looked up on its own by first occurrence, so when a
        /// name appears more than once only its first element is read.
        /// </summary>
        public void DeSerializeXMLResponse(String Param)
        {
            this.PaylinqTransID = MsgTool.GetXMLTagValue(Param, "PAYLinqTransId");
            this.ResponseCode = MsgTool.GetXMLTagValue(Param, "TransRespCode");
            this.ResponseMessage = MsgTool.GetXMLTagValue(Param, "TransRespMsg");
            this.ProviderTrans = MsgTool.GetXMLTagValue(Param, "ProviderTransID");
            this.HostResponseCode = MsgTool.GetXMLTagValue(Param, "HostResponseCode");
            this.Amount = MsgTool.GetXMLTagValue(Param, "ProcessedAmount");
            this.CardNo = MsgTool.GetXMLTagValue(Param, "CardNo");
            this.CardExp = MsgTool.GetXMLTagValue(Param, "CardExpDate");
            this.CustomerName = MsgTool.GetXMLTagValue(Param, "CustomerName");
            this.EMVAC = MsgTool.GetXMLTagValue(Param, "EMVAc");
            this.EMVTvr = MsgTool.GetXMLTagValue(Param, "EmvTvr");
            this.EMVAid = MsgTool.GetXMLTagValue(Param, "EmvAid");
            this.EMVTsi = MsgTool.GetXMLTagValue(Param, "EmvTsi");
            this.EMVAtc = MsgTool.GetXMLTagValue(Param, "EMVATC");
            this.EMVAppLabel = MsgTool.GetXMLTagValue(Param, "EMVAppLabel");
            this.EMVName = MsgTool.GetXMLTagValue(Param, "EmvName");
            this.EMVIad = MsgTool.GetXMLTagValue(Param, "EMVIAD");
            
            this.CardEntry = MsgTool.GetXMLTagValue(Param, "cardentrymode");
            this.CardType = MsgTool.GetXMLTagValue(Param, "CardTypeUsed");
            this.Surcharge = MsgTool.GetXMLTagValue(Param, "SurCharge");
            this.Tip = MsgTool.GetXMLTagValue(Param, "TipAmt");

            this.ReferenceNumber = MsgTool.GetXMLTagValue(Param, "TransactionReferenceNumber");
        }

        /// <summary>
        /// Returns string.Empty whatever the field values are.
        /// </summary>
        public string SerializeResponse()
        {
            
            return string.Empty;
        }
    }

    /// <summary>
    /// Request fields written into a single &lt;TRANS&gt; element by SerializeResponse.
    /// </summary>
    public struct RenvoliaRequest
    {
        public string request_type;
        public string action_type;
        public string req_trans_id;
        public string amount;
        public string provider;
        public string card_no;
        public Boolean isqueued;
        public string location;
        public string register;
        public string cashier;
        public string dataToParse;

        /// <summary>
        /// Emits an element only for each non-empty string field, in a fixed order. For example, a
        /// request with only amount set becomes
        /// &lt;TRANS&gt;&lt;AMOUNT&gt;…&lt;/AMOUNT&gt;&lt;ISQUEUED&gt;FALSE&lt;/ISQUEUED&gt;&lt;/TRANS&gt;.
        /// dataToParse is the only tag not written in upper case; readers using GetXMLTagValue
        /// ignore case anyway.
        /// </summary>
        public string SerializeResponse()
        {
            string strRequest    = "<TRANS>";
            if (!string.IsNullOrEmpty(this.request_type))
            {
                strRequest = strRequest + "<REQUEST_TYPE>" + this.request_type.ToString() + "</REQUEST_TYPE>" ;
            }  
            if (!string.IsNullOrEmpty(this.action_type))
            {
                strRequest = strRequest + "<ACTION_TYPE>" + this.action_type.ToString() + "</ACTION_TYPE>";
            }
            if (!string.IsNullOrEmpty(this.req_trans_id))
            {
                strRequest = strRequest + "<REQ_TRANS_ID>" + this.req_trans_id.ToString() + "</REQ_TRANS_ID>";
            }
            if (!string.IsNullOrEmpty(this.amount))
            {
                strRequest = strRequest + "<AMOUNT>" + this.amount.ToString() + "</AMOUNT>";
            }
            if (!string.IsNullOrEmpty(this.provider))
            {
                strRequest = strRequest + "<PROVIDER>" + this.provider.ToString() + "</PROVIDER>";
            }
            if (!string.IsNullOrEmpty(this.card_no))
            {
                strRequest = strRequest + "<CARD_NO>" + this.card_no.ToString() + "</CARD_NO>";
            }
            // Written even when isqueued keeps its default false, so every serialized request
            // carries an ISQUEUED element with TRUE or FALSE.
            strRequest = strRequest + "<ISQUEUED>" + ((this.isqueued) ? "TRUE" : "FALSE") + "</ISQUEUED>";
            if (!string.IsNullOrEmpty(this.location))
            {
                strRequest = strRequest + "<LOCATION>" + this.location.ToString() + "</LOCATION>" ;
            }
            if (!string.IsNullOrEmpty(this.register))
            {
                strRequest = strRequest + "<REGISTER>" + this.register.ToString() + "</REGISTER>" ;
            }
            if (!string.IsNullOrEmpty(this.cashier))
            {
                strRequest = strRequest + "<CASHIER>" + this.cashier.ToString() + "</CASHIER>" ;
            }
            if (!string.IsNullOrEmpty(this.dataToParse))
            {
                strRequest = strRequest + "<dataToParse>" + this.dataToParse.ToString() + "</dataToParse>";
            }
            strRequest = strRequest + "</TRANS>";
            return strRequest;
        }
    }

    /// <summary>
    /// Register address, location code and register code, written inside a &lt;SourceRegister&gt;
    /// wrapper.
    /// </summary>
    public struct RenvoliaRegisterIP
    {
        public string IP;
        public string loc_code;
        public string RegCode;

        /// <summary>
        /// Always writes all three child elements, leaving one empty when its field is null or
        /// empty.
        /// </summary>
        public string SerializeRequest()
        {
            string strRequest = "<SourceRegister>" + "<Reg_IP>" + (string.IsNullOrEmpty(this.IP) ? string.Empty : this.IP.ToString()) + "</Reg_IP>" +
            "<Loc_code>" + (string.IsNullOrEmpty(this.loc_code) ? string.Empty : this.loc_code.ToString()) + "</Loc_code>" +
            "<Reg_code>" + (string.IsNullOrEmpty(this.RegCode) ? string.Empty : this.RegCode.ToString()) + "</Reg_code>" +
            "</SourceRegister>";
        
            return strRequest;
        }

        /// <summary>
        /// Reads the child tags wherever they occur in Param; the SourceRegister wrapper is not
        /// required, and a missing tag gives string.Empty.
        /// </summary>
        public void DeSerializeXMLRequest(String Param)
        {
            this.IP = MsgTool.GetXMLTagValue(Param, "Reg_IP");
            this.loc_code = MsgTool.GetXMLTagValue(Param, "Loc_code");
            this.RegCode = MsgTool.GetXMLTagValue(Param, "Reg_code");
        }
    }
    /// <summary>
    /// A Message Service Listener Class
    /// </summary>
    /// 
    public class MsgSvr
    {
        /// <summary>
        /// Settings read by Listen4Request: the port, the SSL options, and the request and response
        /// framing strings. Defaults are ASCII encoding with STX (char 2) as the start marker and
        /// ETX (char 3) as the end marker in both directions. A non-empty SSLMode turns on
        /// certificate loading and the secure connection path.
        /// </summary>
        public class SvrCnnProperties
        {
            public int PortToListen;
            public string SSLMode = string.Empty;
            public string SSLCertPath = string.Empty;
            public string SSLPwd = string.Empty;
            public System.Text.Encoding ClientEncode = Encoding.ASCII;
            public string ReqStartMsgIndicator = ((char)2).ToString();
            public string ReqEndMsgIndicator = ((char)3).ToString();
            public string RespStartMsgIndicator = ((char)2).ToString();
            public string RespEndMsgIndicator = ((char)3).ToString();
        }
        internal delegate void raiseMsgToParent(MsgDataEvent e);

        /// <summary>
        /// Set to true by Listen4Request when ConvType is fendazo and CommPort is empty or missing.
        /// It is passed only to non-SSL connections and is not set back to false in this class.
        /// </summary>
        public bool _disconnect;
        internal bool _heartbeatEnabled;
        private TcpListener m_objTCPListener;

        /// <summary>
        /// Event This event is raised when a message is read from a tcp connection (optional)
        /// </summary>
        public event EventHandler<MsgDataEvent> MessageProcessor;
        /// <summary>
        /// Mark to stop listening when true
        /// </summary>
        public bool StopListening
        {
            get;
            set;
        }
        /// <summary>
        /// Optional target, for example a Windows Forms control, that RaiseMsgEvent uses to run
        /// handlers on that target's thread.
        /// </summary>
        public ISynchronizeInvoke EventSyncInvoke
        {
            get;
            set;
        }
        /// <summary>
        /// Copies the delegate to a local, so an unsubscribe on another thread cannot null it
        /// between the check and the call. With EventSyncInvoke set, ISynchronizeInvoke.Invoke runs
        /// the handler on the target's thread and blocks the listener until it returns; otherwise
        /// the handler runs on the calling thread. With no subscribers, the message is dropped.
        /// </summary>
        private void RaiseMsgEvent(MsgDataEvent e)
        {
            EventHandler<MsgDataEvent> handler1 = this.MessageProcessor;
            if (handler1 != null)
            {
                if (this.EventSyncInvoke == null)
                    handler1(this, e);
                else
                    this.EventSyncInvoke.Invoke(handler1, new object[] { this, e });
            }
        }
        /// <summary>
        /// The main listen method - should be done as separate thread
        /// for further scalability
        /// </summary>
        /// <param name="boolAsyncSendRec">Not used</param>
        /// <param name="svrProp">The listening port, SSL settings and message indicators</param>
        public void Listen4Request(bool boolAsyncSendRec, SvrCnnProperties svrProp)
        {
            // Blocks the calling thread: it returns only after StopListening is set or an
            // exception ends the loop.
            IPAddress ipAddr;
            TcpClient objTCPClient;
            String strIP = string.Empty;
            String strKeyOnly = string.Empty;
            String strKeyToUse = string.Empty;
            Boolean blHeartBeat = false;
            Boolean blTCPHB = false;
            bool IsPax=false;
            try
            {
                // GetFolderPath returns an empty string when the folder is unavailable. In that
                // case, or when the file is missing there or the lookup throws, Renvolia.ini is
                // taken from the current directory.
                if ( Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) != "")
                {
                    strKeyToUse = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\\Renvolia\\Renvolia\\Renvolia.ini";
                    if (!System.IO.File.Exists(strKeyToUse))
                    {
                        strKeyToUse = System.Environment.CurrentDirectory + "\\Renvolia.ini";
                    }
                }
                else
                {
                    strKeyToUse = System.Environment.CurrentDirectory + "\\Renvolia.ini";
                }
            }
            catch (Exception ep)
            {
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, ep.Message);
                strKeyToUse = System.Environment.CurrentDirectory + "\\Renvolia.ini";
            }
            // If no Renvolia.ini is found, both heartbeat flags and IsPax stay false and
            // _disconnect keeps its current value. The file is searched with GetXMLTagValue, so
            // each setting is tag-delimited, e.g. <TCPHeartBeat>true</TCPHeartBeat>.
            if (System.IO.File.Exists(strKeyToUse))
            {
                string iniText = System.IO.File.ReadAllText(strKeyToUse);

                strIP = MsgTool.GetXMLTagValue(iniText, @"HeartBeat");
                // Boolean.TryParse accepts true or false in any letter case. A missing tag yields
                // an empty string, which fails to parse and leaves the flag false.
                if (!Boolean.TryParse(strIP, out blHeartBeat))
                {
                    blHeartBeat = false;
                }
                // The TCPHeartBeat flag is passed to every connection object created below, on
                // both the SSL and the plain path.
                strIP = MsgTool.GetXMLTagValue(iniText, @"TCPHeartBeat");
                if (!Boolean.TryParse(strIP, out blTCPHB))
                {
                    blTCPHB = false;
                }
                strIP = MsgTool.GetXMLTagValue(iniText, "ConvType");
                // ConvType is compared trimmed and lower-cased. A value that is neither "pax" nor
                // "fendazo" changes nothing.
                if (strIP.Trim().ToLower() == "pax")
                {
                    IsPax = true;
                }
                else if (strIP.Trim().ToLower() == "fendazo")
                {
                    // For fendazo, an empty or missing CommPort marks every later plain connection
                    // with the disconnect flag.
                    strIP = MsgTool.GetXMLTagValue(iniText, "CommPort");
                    if (strIP == string.Empty)
                    {
                        this._disconnect = true;
                    }
                }
            }
            try
            {
               
                // Stays null on the non-SSL path; on the SSL path it is either assigned or an
                // exception is thrown before the listener starts.
                X509Certificate2 ssl_cert = null;
                if (!string.IsNullOrEmpty(svrProp.SSLMode))
                {
                    // This status event is raised before the certificate is loaded or the port is
                    // bound, so it can appear even when listening then fails.
                    this.RaiseMsgEvent(new MsgDataEvent(MsgDataEvent.MsgType.Status, "Secure listening on port " + svrProp.PortToListen.ToString()));
                    if (!string.IsNullOrEmpty(svrProp.SSLCertPath))
                    {
                        // The certificate file is opened with SSLPwd. A wrong password or an
                        // unreadable file throws into the outer catch, which reports an Error
                        // event and stops the listener.
                        ssl_cert = new X509Certificate2(svrProp.SSLCertPath, svrProp.SSLPwd);
                    }
                    else
                    {
                        // With no certificate path, the first embedded resource whose name
                        // contains "renvolia.key" is loaded with an empty password. If none
                        // matches, the throw below reaches the outer catch before the listener is
                        // created.
                        var assembly = System.Reflection.Assembly.GetExecutingAssembly();
                        byte[] buffer;
                        var resourceNames = assembly.GetManifestResourceNames();
                        foreach (var resourceName in resourceNames)
                        {
                            // Matching uses the lower-cased resource name, so any letter case of
                            // renvolia.key counts, and the name only has to contain it, not end
                            // with it.
                            if (resourceName.ToLower().IndexOf(@"renvolia.key") >= 0)
                            {
                                using (Stream stream = assembly.GetManifestResourceStream(resourceName))
                                {
                                    buffer = new byte[stream.Length];
                                    stream.Read(buffer, 0, (int)stream.Length);
                                }
                                ssl_cert = new X509Certificate2(buffer, String.Empty);
                                break;
                            }
                        }
                        if (ssl_cert == null)
                            throw new Exception("Can't locate ssl key");
                    }
                }
                else
                {
                    this.RaiseMsgEvent(new MsgDataEvent(MsgDataEvent.MsgType.Status, "Listening on port " + svrProp.PortToListen.ToString()));
                }
                //Listen on every address the machine has
                ipAddr = IPAddress.Any;

                m_objTCPListener = new TcpListener(ipAddr, svrProp.PortToListen);
                // Does not request exclusive use of the port for this listener.
                m_objTCPListener.ExclusiveAddressUse = false;
                //Start to Listen
                m_objTCPListener.Start();
                //Keep on listening to new tcp requests till StopListening is set
                while (!this.StopListening)
                {
                    // Pending is polled, so AcceptTcpClient runs only when a connection is waiting
                    // and never blocks, and StopListening is checked after each 300 ms sleep. At
                    // most one client is accepted per pass, so five clients arriving together take
                    // about 5 × 300 ms = 1.5 s to accept.
                    if (m_objTCPListener.Pending())
                    {
                        objTCPClient = m_objTCPListener.AcceptTcpClient();
                        objTCPClient.SendBufferSize = 512;
                        if (objTCPClient.Client.Connected)
                        {
                            try
                            {
                                // The acknowledgement is written straight to the raw socket before
                                // the connection object is built, so it goes out as unencrypted
                                // bytes on both paths. IsPax is checked first, so a pax setting
                                // sends the single-byte ack even when the converter is
                                // Converter_TenderRetail.
                                if (IsPax)
                                {
                                    this.SendAck(objTCPClient);
                                }
                                else if (BelriRen.Program.m_Converter is BelriRen.Converter_TenderRetail)
                                {
                                    this.SendTenderRetailRequestAck(objTCPClient);
                                };
                                // Each connection gets its own MirenoSvcToProcessorComm built from
                                // the framing settings and RaiseMsgEvent, and the listener keeps
                                // no reference to it. Only the plain constructor receives
                                // _disconnect.
                                if (!string.IsNullOrEmpty(svrProp.SSLMode))
                                {
                                    new MirenoSvcToProcessorComm(ssl_cert, svrProp.SSLMode, objTCPClient, this.RaiseMsgEvent,
                                        svrProp.ReqStartMsgIndicator, svrProp.ReqEndMsgIndicator, svrProp.RespStartMsgIndicator, svrProp.RespEndMsgIndicator, svrProp.ClientEncode, blTCPHB);
                                }
                                else
                                {
                                    new MirenoSvcToProcessorComm(objTCPClient, this.RaiseMsgEvent,
                                        svrProp.ReqStartMsgIndicator, svrProp.ReqEndMsgIndicator, svrProp.RespStartMsgIndicator, svrProp.RespEndMsgIndicator, svrProp.ClientEncode, this._disconnect, blTCPHB);
                                }
                            }
                            catch (Exception exp)
                            {
                                // Reports the failure tagged with the remote address, taken as the
                                // endpoint text before its first ':', so "address:port" gives
                                // "address". The loop then keeps listening.
                                this.RaiseMsgEvent(new MsgDataEvent(MsgDataEvent.MsgType.Error, exp.ToString(), objTCPClient.Client.RemoteEndPoint.ToString().Substring(0, objTCPClient.Client.RemoteEndPoint.ToString().IndexOf(":"))));
                            }
                        }
                    }
                    Thread.Sleep(300);
                }
            }
            catch (ThreadAbortException)
            {
                // An aborted thread returns without raising an Error event; the finally block
                // still stops the listener.
                return;
            }
            catch (Exception exp)
            {
                // Any other exception, including a certificate failure, ends listening and is
                // raised as an Error event with no remote address.
                this.RaiseMsgEvent(new MsgDataEvent(MsgDataEvent.MsgType.Error, exp.ToString()));
            }
            finally
            {
                try
                {
                    // Stop runs on every exit path, and any exception it throws is discarded, for
                    // instance a NullReferenceException when no listener was ever created.
                    m_objTCPListener.Stop();
                }
                catch
                {
                }
            }
        }
        
        /// <summary>
        /// Sends the single byte 6 on the raw socket. It returns true whether or not the send
        /// succeeds, logging "Ack quit" on failure; Listen4Request ignores the result.
        /// </summary>
        private bool SendAck(TcpClient objTCPClient)
        {
            try
            {
                byte[] objBuffer ={ 6 }; //ACK
                PayLTool.PayLLogger.WriteDebugMsg("Ack");
                objTCPClient.Client.Send(objBuffer);
                return true;
            }
            catch (Exception)
            {
                PayLTool.PayLLogger.WriteDebugMsg("Ack quit");
                return true;
            }
        }
        /// <summary>
        /// Sends char 6 followed by "Wait, request sent", ASCII-encoded as 1 + 18 = 19 bytes, on
        /// the raw socket. Like SendAck, it returns true even after an exception and logs the
        /// exception text.
        /// </summary>
        private bool SendTenderRetailRequestAck(TcpClient objTCPClient)
        {
            String sendStr = Convert.ToChar(6) + "Wait, request sent";
            try
            {
                byte[] objBuffer = System.Text.Encoding.ASCII.GetBytes(sendStr); //ACK
                PayLTool.PayLLogger.WriteDebugMsg("Sending TR ACK => " + sendStr);
                objTCPClient.Client.Send(objBuffer);
                return true;
            }
            catch (Exception ex)
            {
                PayLTool.PayLLogger.WriteDebugMsg("Exception sending TR ACK => " + ex.ToString());
                return true;
            }
        }
    }
}
