/*
 * Accepts table-pay requests over WCF web endpoints, as an XML or JSON body, works out which
 * payment terminal sent them, and when the request names no cashier, table or check, runs a dialog
 * on that terminal on a background thread to collect them. Post and RequestTransactionXML fill the
 * instance fields, and ProcessTerminalMsg resolves strTermID, marks the terminal busy in
 * GlobalParams.TerminalInUse and starts GetRequiredInfo. That method prompts through
 * ProcessorComm, queries TablePayProcessor, can narrow the result with the GetTable or GetCheck
 * menus, and forwards each chosen check through TCPClientReq before starting SendTableCharge. The
 * background threads read the same instance fields after the HTTP reply has gone out, and the
 * failure paths remove the terminal from TerminalInUse so it can be used again.
 */
using System;
using System.Collections.Generic;
using System.ServiceModel.Web;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.Net;
using BeldeTra.dtsPAYLinqSettingsTableAdapters;
using System.Xml;
using PayLTool;
using System.IO;
using System.Net.Sockets;
using ZenbeVia;
using System.Text;
using ca.renvolia.TablePay;
using System.Threading;
using ca.renvolia.SynoRex;
using PayLComm.MiscCommProp;
using Newtonsoft.Json;
using System.Data.Odbc;
using System.Xml.Serialization;
using System.Data.SqlClient;
using POS = ca.renvolia.POS;

namespace BeldeTra
{
    /// <summary>
    /// Request state is kept in instance fields rather than passed as arguments, because the worker
    /// threads started from ProcessTerminalMsg read and overwrite these fields after the web call
    /// has returned.
    /// </summary>
    public class CalmevikTablePayHost : ICalmevikWHost
    {
        /// <summary>
        /// CashierID, TableNo and ReceiptNo start from the request; an empty or null value means
        /// "not given" and lets the terminal dialog fill it in. GprsID, when set, selects terminal
        /// lookup by that ID instead of by caller IP.
        /// </summary>
        internal string CashierID = string.Empty;
        internal string TableNo = string.Empty;
        internal string ReceiptNo = string.Empty;
        internal string GprsID = string.Empty;
        /// <summary>
        /// Terminal ID resolved by ProcessTerminalMsg; GetRequiredInfo, GetTable, GetCheck,
        /// SendTableCharge, DisplayError and GetInfo all look up terminal settings or TerminalInUse
        /// entries by it.
        /// </summary>
        private string strTermID = string.Empty;

        /// <summary>
        /// Logs once for every instance the host creates.
        /// </summary>
        public CalmevikTablePayHost()
        {
            Logger.WriteDebugLog("Processing Calmevik client request");
        }

        /// <summary>
        /// Replies 200 OK without reading the request stream; only an exception while setting that
        /// status leads to the 500 path.
        /// </summary>
        public void AddUpdateIPAddressXML(Stream content)
        {
            try
            {
                WebOperationContext.Current.OutgoingResponse.StatusCode = HttpStatusCode.OK;
            }
            catch (Exception ex)
            {
                Logger.WriteErrorLog(ex.Message);
                WebOperationContext.Current.OutgoingResponse.StatusCode = HttpStatusCode.InternalServerError;
            }
        }

        /// <summary>
        /// Handles an XML body whose clerk_id, table_num and ticket_num tags give the cashier,
        /// table and check. Unlike Post, "0" is not turned into null here, and GprsID is not set,
        /// so the terminal is found by caller IP unless GprsID was already set on this instance.
        /// </summary>
        public void RequestTransactionXML(Stream content)
        {
            string XMLstr = new StreamReader(content).ReadToEnd();
            PayLLogger.WriteCommMsg(string.Format("RequestTransactionXML. Client Parameter={0}",
                XMLstr), GlobalParams.PAYLSetup.LogPtree, 1);

            try
            {
                Logger.WriteDebugLog(XMLstr);
                CashierID = MsgTool.GetXMLTagValue(XMLstr, "clerk_id", "");
                TableNo = MsgTool.GetXMLTagValue(XMLstr, "table_num", "");
                ReceiptNo = MsgTool.GetXMLTagValue(XMLstr, "ticket_num", "");

                // The status from ProcessTerminalMsg becomes the HTTP reply; the null check lets
                // the method run without a web context, in which case no status is written.
                HttpStatusCode status = ProcessTerminalMsg();
                if (WebOperationContext.Current != null)
                {
                    WebOperationContext.Current.OutgoingResponse.StatusCode = status;
                }
            }
            catch (Exception ex)
            {
                Logger.WriteErrorLog(ex.Message);
                WebOperationContext.Current.OutgoingResponse.StatusCode = HttpStatusCode.InternalServerError;
            }
        }

        /// <summary>
        /// Handles a JSON body deserialized into CalmevikMsgObj; its clerk_id, table_num and
        /// ticket_num are turned into strings and RegisterId becomes GprsID.
        /// </summary>
        public void Post(Stream content)
        {
            string XMLstr = new StreamReader(content).ReadToEnd();
            PayLLogger.WriteCommMsg(string.Format("BeldeTra.TabPayServerHost.Post: JSON Post message received. Client Parameter={0}",
                XMLstr), GlobalParams.PAYLSetup.LogPtree, 1);

            try
            {
                CalmevikMsgObj JsonObject = new CalmevikMsgObj();
                // A JSON body missing clerk_id, table_num or ticket_num makes the ToString calls
                // below throw, which the catch turns into a 500 reply.
                JsonObject = JsonConvert.DeserializeObject<CalmevikMsgObj>(XMLstr);

                Logger.WriteDebugLog(JsonObject.clerk_id.ToString());
                CashierID = JsonObject.clerk_id.ToString();
                TableNo = JsonObject.table_num.ToString();
                ReceiptNo = JsonObject.ticket_num.ToString();
                GprsID = JsonObject.RegisterId;

                // A value of "0" is treated as not given, so a message with all three at 0 is what
                // starts the terminal dialog in ProcessTerminalMsg.
                if (CashierID == "0") CashierID = null;
                if (TableNo == "0") TableNo = null;
                if (ReceiptNo == "0") ReceiptNo = null;

                WebOperationContext.Current.OutgoingResponse.StatusCode = ProcessTerminalMsg();
            }
            catch (Exception ex)
            {
                Logger.WriteErrorLog(ex.Message);
                WebOperationContext.Current.OutgoingResponse.StatusCode = HttpStatusCode.InternalServerError;
            }
        }

        /// <summary>
        /// Returns 412 when no terminal ID can be found; otherwise returns 200. The dialog thread
        /// starts only when cashier, table and check are all empty and the terminal was not already
        /// in TerminalInUse. Example: an all-zero Post from terminal T1 adds T1 and starts
        /// GetRequiredInfo; a second all-zero Post while T1 is listed logs "in use" and returns 200
        /// without starting another dialog.
        /// </summary>
        private HttpStatusCode ProcessTerminalMsg()
        {
            PattTerminal Terminal;
            object objResult = "";
            string strResult = "";
            try
            {
                // A non-empty GprsID selects the GPRS ID lookup; otherwise the terminal is found
                // from the caller's IP address.
                if (string.IsNullOrEmpty(GprsID))
                {
                    strTermID = GetTerminalIDFromIP();
                }
                else
                {
                    strTermID = GetTerminalIDFromGPRSID();
                }
            }
            catch (Exception ex)
            {
                // A lookup exception is only logged; the empty check below then rejects the
                // request if strTermID is still empty.
                Logger.WriteDebugLog("Exception: " + ex.Message);
            }
            if (string.IsNullOrEmpty(strTermID))
            {
                PayLLogger.WriteCommMsg("BeldeTra.TabPayServerHost.ProcessTerminalMsg: Terminal ID from IP failed.",
                GlobalParams.PAYLSetup.LogPtree, 1);
                Logger.WriteDebugLog("Terminal ID from IP failed.");
                return HttpStatusCode.PreconditionFailed;
            }
            else
            {
                // The code reads a null TerminalID on the Find result as "no entry for this
                // terminal".
                Terminal = GlobalParams.TerminalInUse.Find(x => x.TerminalID == strTermID);
                // Registers the terminal as busy only for a request with no cashier, table or
                // check, which is the case that goes on to start the dialog below.
                if (Terminal.TerminalID == null && string.IsNullOrEmpty(CashierID) && string.IsNullOrEmpty(TableNo) && string.IsNullOrEmpty(ReceiptNo))
                {
                    PayLLogger.WriteCommMsg("Add the terminal " + strTermID + " to in use list");
                    Terminal.TerminalID = strTermID;
                    GlobalParams.TerminalInUse.Add(Terminal);
                }
                else
                {
                    // The terminal is already listed and this is another bare request, so a second
                    // dialog is not started.
                    if (string.IsNullOrEmpty(CashierID) && string.IsNullOrEmpty(ReceiptNo) && string.IsNullOrEmpty(TableNo))
                    {
                        PayLLogger.WriteCommMsg("Terminal " + strTermID + " is in use");
                        return System.Net.HttpStatusCode.OK;
                    }
                }
                // Only reached for bare requests when the terminal was just added above; requests
                // that carry any of the three values fall to the else branch and get 200 with no
                // further work here.
                if (string.IsNullOrEmpty(CashierID) && string.IsNullOrEmpty(TableNo) && string.IsNullOrEmpty(ReceiptNo))
                {
                    Thread ProcessThread = new Thread(new ThreadStart(GetRequiredInfo));
                    ProcessThread.Start();
                    return System.Net.HttpStatusCode.OK;
                }
                else
                {
                    return System.Net.HttpStatusCode.OK;
                }
            }
        }

        /// <summary>
        /// Runs on its own thread. It prompts the terminal for whatever is missing, queries the POS
        /// through TablePayProcessor, narrows to one table or check if needed, sends one message
        /// per matching check and then starts SendTableCharge. Every early return after a failed
        /// prompt or query removes strTermID from TerminalInUse, so the terminal can start a new
        /// dialog.
        /// </summary>
        private void GetRequiredInfo()
        {
            ClientSettings ClientSetup = new ClientSettings();
            ClientSettings.CRDBParam objCrDBSetup = new ClientSettings.CRDBParam();
            bool reqCashier = true;
            bool reqCheck = true;
            bool reqTable = true;
            object objResult = "";
            string strResult = "";

            PattTerminal Terminal;
            RenvoliaPlatform m_Platform;
            ProcessorRequestParamCrDB requestMsg = new ProcessorRequestParamCrDB();
            ProcessorComm ClntRequest = new ProcessorComm();
            TCPClientReq objClntRequest = new TCPClientReq();
            GlobalParams.Platforms.TryGetValue(GlobalParams.TABLEPAYSetup.Provider, out m_Platform);
            try
            {
                objResult = DBServer.LookUpValue("SELECT s_value FROM tblservicesext WHERE s_name ='PT_REQ_CASHIER'");
                if (objResult != null)
                {
                    reqCashier = Convert.ToBoolean(objResult);
                }
                objResult = DBServer.LookUpValue("SELECT s_value FROM tblservicesext WHERE s_name ='PT_REQ_CHECK'");
                if (objResult != null)
                {
                    reqCheck = Convert.ToBoolean(objResult);
                }
                objResult = DBServer.LookUpValue("SELECT s_value FROM tblservicesext WHERE s_name ='PT_REQ_TABLE'");
                if (objResult != null)
                {
                    reqTable = Convert.ToBoolean(objResult);
                }
                objCrDBSetup = ClientSetup.GetTerminalSettingByID(strTermID);
                // With no platform configured for the table-pay provider, the dialog ends here;
                // when it is found, its PATT flags decide which prompts run below, after the
                // database lookups above.
                if (!GlobalParams.Platforms.TryGetValue(GlobalParams.TABLEPAYSetup.Provider, out m_Platform))
                {
                    return;
                }
                else
                {
                    reqCashier = m_Platform.PATTCashier;
                    reqCheck = m_Platform.PATTCheck;
                    reqTable = m_Platform.PATTTable;
                }
                // The provider processor must be launched before ProcessorComm sends to HostIP and
                // HostPort, which point at this machine and the platform's port.
                GlobalParams.LaunchProviderProcessor(m_Platform);
                objCrDBSetup = ClientSetup.GetTerminalSettingByID(strTermID);
                // A TCP/IP pin pad is addressed by its IP in CompType; any other kind gets the
                // upper-cased COM name, with the port number set separately in SerialPort.
                if (objCrDBSetup.DeviceCommType == PinPadCommType.TCPIP)
                    requestMsg.CompType = objCrDBSetup.TermIP;
                else
                    requestMsg.CompType = PinPadCommType.COM.ToString().ToUpper();
                requestMsg.SerialPort = objCrDBSetup.PortNumber.ToString();
                ClntRequest.HostIP = Environment.MachineName;
                ClntRequest.HostPort = m_Platform.PlatformPort;
                requestMsg.TransTO = requestMsg.TransTO = GlobalParams.ClientTimeoutFromTimeout(GlobalParams.PAYLSetup.CrDbTransTimeOut).ToString();
                // When both table and check prompting are on, a two-item menu is sent with Action
                // 41 and the reply's MenuChoice decides the path. "By Table" drops the check
                // prompt, and any other non-empty answer drops the table prompt, so at most one of
                // the two is asked next.
                if (reqCheck && reqTable)
                {
                    requestMsg.Action = "41";
                    requestMsg.CustomValue.GprsID = GprsID;
                    requestMsg.CustomValue.TerminalUsageAuthKey = objCrDBSetup.AuthorizedKey1;


                    requestMsg.CustomValue.Menu.Title = "Select Method";
                    requestMsg.CustomValue.Menu.Items = "<Choice>By Table</Choice><Choice>By Check</Choice>";
                    requestMsg.CustomValue.Menu.ItemCount = "2";

                    requestMsg.CustomValue.TerminalAuthKey = objCrDBSetup.AuthKey;

                    ClntRequest.SendRequest2(requestMsg.SerializeRequest(),
                        GlobalParams.ProviderTransTimeOut(GlobalParams.PAYLSetup.CrDbTransTimeOut));
                    strResult = GetXMLTagValue(ClntRequest.TransResponse, "MenuChoice");
                    // An empty MenuChoice, for example after a timeout, releases the terminal and
                    // ends the dialog.
                    if (string.IsNullOrEmpty(strResult))
                    {
                        Terminal = GlobalParams.TerminalInUse.Find(x => x.TerminalID == strTermID);
                        if (Terminal.TerminalID != null) GlobalParams.TerminalInUse.Remove(Terminal);
                        return;
                    }
                    if (strResult == "By Table")
                    {
                        reqCheck = false;
                    }
                    else
                    {
                        reqTable = false;
                    }
                }
                // The three prompts that follow all reuse requestMsg with Action 42, overwriting
                // the Input fields each time; each answer is read from the MenuChoice tag of the
                // reply.
                requestMsg.Action = "42";
                if (reqCashier)
                {
                    requestMsg.CustomValue.GprsID = GprsID;
                    requestMsg.CustomValue.TerminalUsageAuthKey = objCrDBSetup.AuthorizedKey1;

                    requestMsg.CustomValue.Input.Prompt = "Server Number:";
                    requestMsg.CustomValue.Input.Default = "";
                    requestMsg.CustomValue.Input.InputType = "n";
                    requestMsg.CustomValue.Input.Length = "10";
                    requestMsg.CustomValue.Input.Mask = "";

                    requestMsg.CustomValue.TerminalAuthKey = objCrDBSetup.AuthKey;

                    ClntRequest.SendRequest2(requestMsg.SerializeRequest(),
                        GlobalParams.ProviderTransTimeOut(GlobalParams.PAYLSetup.CrDbTransTimeOut));
                    strResult = GetXMLTagValue(ClntRequest.TransResponse, "MenuChoice");
                    // The cashier answer is required: an empty reply releases the terminal and
                    // stops, while empty table or check answers below just leave the field as it
                    // was.
                    if (string.IsNullOrEmpty(strResult))
                    {
                        Terminal = GlobalParams.TerminalInUse.Find(x => x.TerminalID == strTermID);
                        if (Terminal.TerminalID != null) GlobalParams.TerminalInUse.Remove(Terminal);
                        return;
                    }
                    CashierID = strResult;
                }
                if (reqTable)
                {
                    requestMsg.CustomValue.GprsID = GprsID;
                    requestMsg.CustomValue.TerminalUsageAuthKey = objCrDBSetup.AuthorizedKey1;

                    requestMsg.CustomValue.Input.Prompt = "Table Number:";
                    requestMsg.CustomValue.Input.Default = "";
                    requestMsg.CustomValue.Input.InputType = "n";
                    requestMsg.CustomValue.Input.Length = "10";
                    requestMsg.CustomValue.Input.Mask = "";

                    requestMsg.CustomValue.TerminalAuthKey = objCrDBSetup.AuthKey;

                    ClntRequest.SendRequest2(requestMsg.SerializeRequest(),
                        GlobalParams.ProviderTransTimeOut(GlobalParams.PAYLSetup.CrDbTransTimeOut));
                    strResult = GetXMLTagValue(ClntRequest.TransResponse, "MenuChoice");
                    if (!string.IsNullOrEmpty(strResult))
                    {
                        TableNo = strResult;
                    }
                }

                if (reqCheck)
                {
                    requestMsg.CustomValue.GprsID = GprsID;
                    requestMsg.CustomValue.TerminalUsageAuthKey = objCrDBSetup.AuthorizedKey1;

                    requestMsg.CustomValue.Input.Prompt = "Check Number:";
                    requestMsg.CustomValue.Input.Default = "";
                    requestMsg.CustomValue.Input.InputType = "n";
                    requestMsg.CustomValue.Input.Length = "10";
                    requestMsg.CustomValue.Input.Mask = "";

                    requestMsg.CustomValue.TerminalAuthKey = objCrDBSetup.AuthKey;

                    ClntRequest.SendRequest2(requestMsg.SerializeRequest(),
                        GlobalParams.ProviderTransTimeOut(GlobalParams.PAYLSetup.CrDbTransTimeOut));
                    strResult = GetXMLTagValue(ClntRequest.TransResponse, "MenuChoice");
                    if (!string.IsNullOrEmpty(strResult))
                    {
                        ReceiptNo = strResult;
                    }
                }

                // Queries the POS with whatever is known so far; null or empty Check, Table or
                // Server values are passed as they are to TablePayProcessor.
                TablePayRequest req = new TablePayRequest();
                req.RequestType = RequestTypes.query;
                req.Check = ReceiptNo;
                req.Table = TableNo;
                req.Server = CashierID;
                req.TerminalIPAddress =  objCrDBSetup.TermIP;
                TablePayResponse response = TablePayProcessor.ProcessRequest(req);
                if (response.success == false)
                {
                    // Here the terminal entry is found by the settings' TerminalID instead of
                    // strTermID, and only if that ID is non-null.
                    if (objCrDBSetup.TerminalID != null)
                    {
                        Terminal = GlobalParams.TerminalInUse.Find(x => x.TerminalID == objCrDBSetup.TerminalID);
                        GlobalParams.TerminalInUse.Remove(Terminal);
                    }

                    if (string.IsNullOrEmpty(response.responseText))
                    {
                        strResult = "Could not retrieve data from POS";
                    }
                    else
                    {
                        strResult = response.responseText;
                    }
                    // The error text is shown on the terminal from a separate thread, so this
                    // thread can log and return without waiting for the terminal's reply.
                    Thread ProcessThread = new Thread(() => DisplayError(strResult, strTermID, GprsID));
                    ProcessThread.Start();
                    Logger.WriteErrorLog(response.Xml);
                    return;
                }
                // At most one of these three branches runs. A single returned table is taken
                // directly when no table was entered, and the GetTable menu runs whenever table
                // prompting is on and more than one table came back, even if a table number was
                // typed. GetCheck runs only when neither of those applies and check prompting is
                // on. Example: one table "12" and an empty TableNo sets TableNo to "12" and skips
                // GetCheck.
                if (string.IsNullOrEmpty(TableNo) && response.tables.Count == 1)
                {
                    TableNo = response.tables[0].tableNumber;
                }
                else if (reqTable && response.tables.Count > 1)
                {
                    // GetTable and GetCheck release the terminal themselves before returning
                    // false, so this path only stops.
                    if (GetTable(response) == false)
                    {
                        return;
                    }
                }
                else if (reqCheck)
                {
                    if (GetCheck(response) == false)
                    {
                        return;
                    }
                }
                // An empty TableNo or ReceiptNo acts as a wildcard: with TableNo "7" and no
                // ReceiptNo, every check on table 7 is sent; with both empty, every check in the
                // response is sent.
                foreach (ca.renvolia.POS.POSTable table in response.tables)
                {
                    if (string.IsNullOrEmpty(TableNo) || (table.tableNumber == TableNo))
                    {
                        foreach (ca.renvolia.POS.POSCheck check in table.checks)
                        {
                            if (string.IsNullOrEmpty(ReceiptNo) || (check.number == ReceiptNo))
                            {
                                string strRequestMsg = string.Empty;
                                // One message per matching check, carrying its number, amount,
                                // server, table, GPRS ID and label; the values are joined into the
                                // string as they are, without escaping.
                                strRequestMsg = "<REQUEST_TYPE>30</REQUEST_TYPE><ACTION_TYPE>60</ACTION_TYPE><RECEIPT_NO>" + check.number +
                                    "</RECEIPT_NO><AMOUNT>" + check.amount + "</AMOUNT><CASHIER>" + check.server + "</CASHIER><TABLE_NO>" +
                                    table.tableNumber + "</TABLE_NO><GPRS_ID>" + GprsID + "</GPRS_ID><CHECKLABEL>" + check.label + "</CHECKLABEL>";
                                objClntRequest.ProcessMessage(strRequestMsg,false,false);
                            }
                        }
                    }
                }

                // The charge request is sent from a new thread after all the per-check messages
                // above have been passed to ProcessMessage.
                Thread ChargeProcessThread = new Thread(new ThreadStart(SendTableCharge));
                ChargeProcessThread.Start();
            }
            catch (Exception ex)
            {
                // Any exception in the dialog, including a failed Convert.ToBoolean on a database
                // flag, is logged and the terminal is released.
                Logger.WriteErrorLog(ex.Message);
                Terminal = GlobalParams.TerminalInUse.Find(x => x.TerminalID == strTermID);
                if (Terminal.TerminalID != null) GlobalParams.TerminalInUse.Remove(Terminal);
            }
        }

        /// <summary>
        /// Builds a single TRANS message from the final cashier, table, terminal and GPRS values
        /// left by GetRequiredInfo and hands it to TCPClientReq.
        /// </summary>
        private void SendTableCharge()
        {
            TCPClientReq objClntRequest = new TCPClientReq();
            string strChrgeRequest = "<TRANS><REQUEST_TYPE>30</REQUEST_TYPE><ACTION_TYPE>61</ACTION_TYPE><CASHIER>" + CashierID + "</CASHIER><TABLE_NO>" +
                    TableNo + "</TABLE_NO><TERMINAL_NO>" + strTermID + "</TERMINAL_NO><GPRS_ID>" + GprsID + "</GPRS_ID></TRANS>";
            Logger.WriteDebugLog("strChrgeRequest: " + strChrgeRequest);
            objClntRequest.ProcessMessage(strChrgeRequest, false, false);
        }

        /// <summary>
        /// Reads the caller's address from the WCF RemoteEndpointMessageProperty of the current
        /// request and maps it to a terminal ID through the tblTerminal adapter; returns null when
        /// the address is empty.
        /// </summary>
        private string GetTerminalIDFromIP()
        {
            string terminalId = null;
            string ipaddr = string.Empty;
            OperationContext context = OperationContext.Current;
            MessageProperties properties = context.IncomingMessageProperties;
            // This needs a current OperationContext, so it only works on the request thread, which
            // is where ProcessTerminalMsg calls it.
            RemoteEndpointMessageProperty endpoint = properties[RemoteEndpointMessageProperty.Name] as RemoteEndpointMessageProperty;
            ipaddr = endpoint.Address;
            Logger.WriteDebugLog("Client IP: " + ipaddr);
            if (!string.IsNullOrEmpty(ipaddr))
            {
                // The adapter uses the shared DBServer connection rather than its own.
                using (tblTerminalTableAdapter Adapter = new tblTerminalTableAdapter())
                {
                    Adapter.Connection = DBServer.DBCnn;
                    terminalId = (string)Adapter.LookUpIDFromIP(ipaddr);
                }
            }
            return terminalId;
        }

        /// <summary>
        /// Same lookup as GetTerminalIDFromIP, but keyed on the GprsID field.
        /// </summary>
        private string GetTerminalIDFromGPRSID()
        {
            string terminalId = null;
            using (tblTerminalTableAdapter Adapter = new tblTerminalTableAdapter())
            {
                Adapter.Connection = DBServer.DBCnn;
                terminalId = (string)Adapter.LookUpIDFromGPRSID(GprsID);
            }
            return terminalId;
        }


        /// <summary>
        /// Shows the returned tables as a menu, then finds which one was picked by rebuilding each
        /// label and comparing it with the reply. On a match, TableNo becomes that table's number;
        /// with no match, TableNo is unchanged and the method still returns true. Returns false,
        /// after releasing the terminal, on a missing platform, a settings failure, an empty reply
        /// or an exception.
        /// </summary>
        private bool GetTable(TablePayResponse response)
        {
            RenvoliaPlatform m_Platform;
            ProcessorComm ClntRequest = new ProcessorComm();
            ClientSettings.CRDBParam objCrDBSetup = new ClientSettings.CRDBParam();
            ProcessorRequestParamCrDB requestMsg = new ProcessorRequestParamCrDB();
            try
            {
                if (!GlobalParams.Platforms.TryGetValue(GlobalParams.TABLEPAYSetup.Provider, out m_Platform))
                {
                    PattTerminal Terminal = GlobalParams.TerminalInUse.Find(x => x.TerminalID == strTermID);
                    if (Terminal.TerminalID != null) GlobalParams.TerminalInUse.Remove(Terminal);
                    return false;
                }
                GlobalParams.LaunchProviderProcessor(m_Platform);
                string strTables = "";
                string strTableNo;
                string strTableTotal;
                double dblTableTotal;
                // Each label is the table name, or the number if the name is empty, followed by
                // the total in cents shown as currency; a total that does not parse as a double is
                // left out.
                foreach (ca.renvolia.POS.POSTable table in response.tables)
                {
                    strTableNo = string.Empty;
                    strTableTotal = string.Empty;
                    if (!string.IsNullOrEmpty(table.tableName))
                    {
                        strTableNo = table.tableName;
                    }
                    else
                    {
                        strTableNo = table.tableNumber;
                    }
                    if (double.TryParse(table.tableTotal, out dblTableTotal))
                    {
                        strTableTotal = String.Format("{0:0.00}", dblTableTotal / 100);
                    }
                    // Labels are padded to 18 characters when they fit. Example: name "12" and
                    // total 4550 give "45.50", so 2+3+5=10 fits and 18-2-5=11 spaces are put
                    // between them. A label that would pass 18 characters uses exactly three
                    // spaces instead.
                    if (strTableNo.Length + 3 + strTableTotal.Length > 18)
                    {
                        strTables += "<Choice>" + strTableNo + "   " + strTableTotal + "</Choice>";
                    }
                    else
                    {
                        string strPadding = new string(' ', 18 - strTableNo.Length - strTableTotal.Length);
                        strTables += "<Choice>" + strTableNo + strPadding + strTableTotal + "</Choice>";
                    }
                    Logger.WriteDebugLog("strTables: " + strTables);
                }
                // The menu title shows CashierID, which may be null or empty if the cashier was
                // not prompted.
                requestMsg.CustomValue.Menu.Title = "Cashier " + CashierID + " tables";
                requestMsg.CustomValue.Menu.Items = strTables;
                requestMsg.CustomValue.Menu.ItemCount = Convert.ToString(response.tables.Count);
                try
                {
                    ClientSettings ClientSetup = new ClientSettings();
                    objCrDBSetup = ClientSetup.GetTerminalSettingByID(strTermID);
                }
                catch
                {
                    PattTerminal Terminal = GlobalParams.TerminalInUse.Find(x => x.TerminalID == strTermID);
                    if (Terminal.TerminalID != null) GlobalParams.TerminalInUse.Remove(Terminal);
                    return false;
                }
                if (objCrDBSetup.DeviceCommType == PinPadCommType.TCPIP)
                    requestMsg.CompType = objCrDBSetup.TermIP;
                else
                    requestMsg.CompType = PinPadCommType.COM.ToString().ToUpper();
                requestMsg.CustomValue.TerminalAuthKey = objCrDBSetup.AuthKey;
                requestMsg.CustomValue.GprsID = GprsID;
                requestMsg.SerialPort = objCrDBSetup.PortNumber.ToString();
                ClntRequest.HostIP = Environment.MachineName;
                ClntRequest.HostPort = m_Platform.PlatformPort;
                requestMsg.Action = "41";
                ClntRequest.SendRequest2(requestMsg.SerializeRequest(),
                    GlobalParams.ProviderTransTimeOut(GlobalParams.PAYLSetup.CrDbTransTimeOut));
                // Compares with "" rather than IsNullOrEmpty; GetXMLTagValue returns String.Empty
                // when the tag is missing, so that case is covered too.
                string strResponse = GetXMLTagValue(ClntRequest.TransResponse, "MenuChoice");
                if (strResponse == "")
                {
                    PattTerminal Terminal = GlobalParams.TerminalInUse.Find(x => x.TerminalID == strTermID);
                    if (Terminal.TerminalID != null) GlobalParams.TerminalInUse.Remove(Terminal);
                    return false;
                }
                // This loop must build labels exactly as the loop above did, or no reply will
                // match and TableNo stays unset.
                foreach (ca.renvolia.POS.POSTable table in response.tables)
                {
                    strTableNo = string.Empty;
                    strTableTotal = "";
                    if (!string.IsNullOrEmpty(table.tableName))
                    {
                        strTableNo = table.tableName;
                    }
                    else
                    {
                        strTableNo = table.tableNumber;
                    }
                    if (double.TryParse(table.tableTotal, out dblTableTotal))
                    {
                        strTableTotal = String.Format("{0:0.00}", dblTableTotal / 100);
                    }
                    if (strTableNo.Length + 3 + strTableTotal.Length > 18)
                    {
                        if (strResponse == strTableNo + "   " + strTableTotal)
                        {
                            TableNo = table.tableNumber;
                        }
                    }
                    else
                    {
                        string strPadding = new string(' ', 18 - strTableNo.Length - strTableTotal.Length);
                        if (strResponse == strTableNo + strPadding + strTableTotal)
                        {
                            TableNo = table.tableNumber;
                        }
                    }
                }
            }
            catch (Exception e)
            {
                Logger.WriteLog(e);
                PattTerminal Terminal = GlobalParams.TerminalInUse.Find(x => x.TerminalID == strTermID);
                if (Terminal.TerminalID != null) GlobalParams.TerminalInUse.Remove(Terminal);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Works like GetTable but lists every check on every table and, on a match, sets both
        /// TableNo and ReceiptNo from the chosen check. The same failure cases release the terminal
        /// and return false.
        /// </summary>
        private bool GetCheck(TablePayResponse response)
        {
            RenvoliaPlatform m_Platform;
            ProcessorComm ClntRequest = new ProcessorComm();
            ClientSettings.CRDBParam objCrDBSetup = new ClientSettings.CRDBParam();
            ProcessorRequestParamCrDB requestMsg = new ProcessorRequestParamCrDB();
            try
            {
                if (!GlobalParams.Platforms.TryGetValue(GlobalParams.TABLEPAYSetup.Provider, out m_Platform))
                {
                    PattTerminal Terminal = GlobalParams.TerminalInUse.Find(x => x.TerminalID == strTermID);
                    if (Terminal.TerminalID != null) GlobalParams.TerminalInUse.Remove(Terminal);
                    return false;
                }
                GlobalParams.LaunchProviderProcessor(m_Platform);
                string strChecks = "";
                string strCheckNo;
                string strCheckTotal;
                // Counts checks across all tables so the menu's ItemCount matches the number of
                // Choice entries.
                int intChecks = 0;
                foreach (ca.renvolia.POS.POSTable table in response.tables) 
                {
                    intChecks += table.checks.Count;

                    foreach (ca.renvolia.POS.POSCheck check in table.checks)
                    {
                        strCheckNo = string.Empty;
                        strCheckTotal = string.Empty;
                        if (!string.IsNullOrEmpty(check.label))
                        {
                            strCheckNo = check.label;
                        }
                        else
                        {
                            strCheckNo = check.number;
                        }
                        if (check.amount != 0)
                        {
                            strCheckTotal = String.Format("{0:0.00}", check.amount / 100.0);
                        }
                        // Only the label and total count toward the 18-character width; the table
                        // number and a space are put in front of that block. Example: table "5",
                        // check "1021", amount 2350 gives "23.50", 4+5=9, so 9 spaces, giving "5
                        // 1021" + 9 spaces + "23.50". An amount of 0 shows no total.
                        if (strCheckNo.Length + 3 + strCheckTotal.Length > 18)
                        {
                            strChecks += "<Choice>" + table.tableNumber + " " + strCheckNo + "   " + strCheckTotal + "</Choice>";
                        }
                        else
                        {
                            string strPadding = new string(' ', 18 - strCheckNo.Length - strCheckTotal.Length);
                            strChecks += "<Choice>" + table.tableNumber + " " + strCheckNo + strPadding + strCheckTotal + "</Choice>";
                        }
                    }
                    Logger.WriteDebugLog("strChecks: " + strChecks);
                }
                requestMsg.CustomValue.Menu.Title = "Cashier " + CashierID + " checks";
                requestMsg.CustomValue.Menu.Items = strChecks;
                requestMsg.CustomValue.Menu.ItemCount = Convert.ToString(intChecks);

                try
                {
                    ClientSettings ClientSetup = new ClientSettings();
                    objCrDBSetup = ClientSetup.GetTerminalSettingByID(strTermID);
                }
                catch
                {
                    PattTerminal Terminal = GlobalParams.TerminalInUse.Find(x => x.TerminalID == strTermID);
                    if (Terminal.TerminalID != null) GlobalParams.TerminalInUse.Remove(Terminal);
                    return false;
                }
                if (objCrDBSetup.DeviceCommType == PinPadCommType.TCPIP)
                    requestMsg.CompType = objCrDBSetup.TermIP;
                else
                    requestMsg.CompType = PinPadCommType.COM.ToString().ToUpper();
                requestMsg.CustomValue.TerminalAuthKey = objCrDBSetup.AuthKey;
                requestMsg.CustomValue.GprsID = GprsID;
                requestMsg.SerialPort = objCrDBSetup.PortNumber.ToString();
                ClntRequest.HostIP = Environment.MachineName;
                ClntRequest.HostPort = m_Platform.PlatformPort;
                requestMsg.Action = "41";
                ClntRequest.SendRequest2(requestMsg.SerializeRequest(),
                    GlobalParams.ProviderTransTimeOut(GlobalParams.PAYLSetup.CrDbTransTimeOut));
                string strResponse = GetXMLTagValue(ClntRequest.TransResponse, "MenuChoice");
                if (strResponse == "")
                {
                    PattTerminal Terminal = GlobalParams.TerminalInUse.Find(x => x.TerminalID == strTermID);
                    if (Terminal.TerminalID != null) GlobalParams.TerminalInUse.Remove(Terminal);
                    return false;
                }
                // Labels are rebuilt exactly as in the menu loop so the reply can be compared with
                // each one; if several match, the last match wins.
                foreach (ca.renvolia.POS.POSTable table in response.tables)
                {
                    foreach (ca.renvolia.POS.POSCheck check in table.checks)
                    {
                        strCheckNo = string.Empty;
                        strCheckTotal = "";
                        intChecks = table.checks.Count;
                        strCheckNo = string.Empty;
                        intChecks = table.checks.Count;
                        if (!string.IsNullOrEmpty(check.label))
                        {
                            strCheckNo = check.label;
                        }
                        else
                        {
                            strCheckNo = check.number;
                        }
                        if (check.amount != 0)
                        {
                            strCheckTotal = String.Format("{0:0.00}", check.amount / 100.0);
                        }
                        if (strCheckNo.Length + 3 + strCheckTotal.Length > 18)
                        {
                            if (strResponse == table.tableNumber + " " + strCheckNo + "   " + strCheckTotal)
                            {
                                TableNo = table.tableNumber;
                                ReceiptNo = check.number;
                            }
                        }
                        else
                        {
                            string strPadding = new string(' ', 18 - strCheckNo.Length - strCheckTotal.Length);
                            if (strResponse == table.tableNumber + " " + strCheckNo + strPadding + strCheckTotal)
                            {
                                TableNo = table.tableNumber;
                                ReceiptNo = check.number;
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                Logger.WriteLog(e);
                PattTerminal Terminal = GlobalParams.TerminalInUse.Find(x => x.TerminalID == strTermID);
                if (Terminal.TerminalID != null) GlobalParams.TerminalInUse.Remove(Terminal);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Sends a request to the POS host and port from TABLEPAYSetup and collects the reply.
        /// Returns true once the text holds both an opening and a closing PTTRequest tag; otherwise
        /// returns false with strResponse holding an exception message or whatever partial text
        /// arrived.
        /// </summary>
        private bool SendPOSRequest(string strRequest, out string strResponse)
        {
            TcpClient client;
            byte[] bToSend;
            byte[] bNetRevBuff = new byte[2048];
            strResponse = String.Empty;

            client = new TcpClient();
            try
            {
                // Send and receive timeouts of 30000 ms are 30 seconds each.
                client.Connect(GlobalParams.TABLEPAYSetup.PosIP, GlobalParams.TABLEPAYSetup.PosPort);
                client.SendTimeout = 30000;
                client.ReceiveTimeout = 30000;
                // Encoding.Default is the system's default code page, so the POS side has to
                // decode with the same one.
                bToSend = Encoding.Default.GetBytes(strRequest);
                PayLLogger.WriteCommMsg("BeldeTra.TabPayServerHost.SendPOSRequest: Sent: " + strRequest,
                    GlobalParams.PAYLSetup.LogPtree, 1);
                client.Client.Send(bToSend);
                // Keeps polling until some data has arrived; once any text is in strResponse and
                // no more bytes are waiting, the loop ends and the method returns false unless the
                // closing tag was seen.
                while (strResponse == String.Empty)
                {
                    try
                    {
                        if (client.Available > 0)
                        {
                            do
                            {
                                // Reads up to 2048 bytes per call and adds them to the response; a
                                // message longer than that is gathered over several passes.
                                int readCount = client.Client.Receive(bNetRevBuff, 2048, SocketFlags.None);
                                if (readCount > 0)
                                {
                                    strResponse += Encoding.Default.GetString(bNetRevBuff, 0, readCount);
                                    bNetRevBuff = new byte[2048];
                                }
                                if (((strResponse.IndexOf("<PTTRequest>") >= 0) &&
                                     (strResponse.IndexOf("</PTTRequest>") > 0)))
                                {
                                    PayLLogger.WriteCommMsg("BeldeTra.TabPayServerHost.SendPOSRequest: Response: " + strResponse,
                                        GlobalParams.PAYLSetup.LogPtree, 1);
                                    client.Close();
                                    return true;
                                }
                                else
                                {
                                    // Waits 100 ms before checking Available again, which gives
                                    // the rest of a split reply time to arrive.
                                    Thread.Sleep(100);
                                }
                            } while (client.Available > 0);
                        }
                    }
                    catch (SocketException ex)
                    {
                        // The socket error is rethrown to the outer catch, which puts its message
                        // in strResponse and returns false.
                        Logger.WriteDebugLog("3");
                        throw ex;
                    }
                }
            }
            catch (Exception e)
            {
                Logger.WriteDebugLog("4");
                strResponse = e.Message;
            }
            Logger.WriteDebugLog("5");
            return false;
        }

        /// <summary>
        /// Case-insensitive tag extraction: both the text and the tag are upper-cased to find
        /// positions, and the value is cut from the original text. Example: "&lt;MenuChoice&gt;By
        /// Table&lt;/MenuChoice&gt;" gives TagStart 0 and a value start of 0+10+2=12; TagEnd is 20,
        /// so the result is the 8 characters "By Table". A null XMLText throws.
        /// </summary>
        private string GetXMLTagValue(string XMLText, string strTagName)
        {
            int TagStart = 0;
            int TagEnd = 0;

            TagStart = XMLText.ToUpper().IndexOf("<" + strTagName.ToUpper() + ">");
            if (TagStart >= 0)
            {
                TagEnd = XMLText.ToUpper().IndexOf("</" + strTagName.ToUpper() + ">");
                // A missing closing tag, or one placed before the opening tag, gives String.Empty.
                if (TagEnd > TagStart)
                    return XMLText.Substring(TagStart + strTagName.Length + 2, TagEnd - (TagStart + strTagName.Length + 2));
            }
            return String.Empty;
        }

        /// <summary>
        /// Shows strMsg on the terminal as an Action 42 input prompt of type "i" with no length
        /// limit; terminal settings are looked up by the instance's strTermID field, and the reply
        /// is not read.
        /// </summary>
        private  void DisplayError(string strMsg, string strTermID, string strGPRSID)
        {
            ProcessorRequestParamCrDB requestMsg = new ProcessorRequestParamCrDB();
            RenvoliaPlatform m_Platform;
            ProcessorComm ClntRequest = new ProcessorComm();
            ClientSettings ClientSetup = new ClientSettings();
            ClientSettings.CRDBParam objCrDBSetup = new ClientSettings.CRDBParam();
            if (!GlobalParams.Platforms.TryGetValue(GlobalParams.TABLEPAYSetup.Provider, out m_Platform))
            {
                return;
            }
            GlobalParams.LaunchProviderProcessor(m_Platform);
            ClntRequest.HostIP = Environment.MachineName;
            ClntRequest.HostPort = m_Platform.PlatformPort;
            // This uses this.strTermID, the field, rather than the strTermID parameter.
            objCrDBSetup = ClientSetup.GetTerminalSettingByID(this.strTermID);
            requestMsg.Action = "42";
            if (objCrDBSetup.DeviceCommType == PinPadCommType.TCPIP)
                requestMsg.CompType = objCrDBSetup.TermIP;
            else
                requestMsg.CompType = PinPadCommType.COM.ToString().ToUpper();
            requestMsg.TransTO = GlobalParams.ClientTimeoutFromTimeout(GlobalParams.PAYLSetup.CrDbTransTimeOut).ToString();
            requestMsg.SerialPort = objCrDBSetup.PortNumber.ToString();
            requestMsg.CustomValue.Input.Prompt = strMsg;
            requestMsg.CustomValue.Input.Default = "";
            requestMsg.CustomValue.Input.InputType = "i";
            requestMsg.CustomValue.Input.Length = "";
            requestMsg.CustomValue.Input.Mask = "";
            requestMsg.CustomValue.GprsID = strGPRSID;
            requestMsg.CustomValue.TerminalAuthKey = objCrDBSetup.AuthKey;
            Logger.WriteDebugLog("DisplayError: " + strMsg);
            ClntRequest.SendRequest2(requestMsg.SerializeRequest(),
                GlobalParams.ProviderTransTimeOut(GlobalParams.PAYLSetup.CrDbTransTimeOut));
        }

        /// <summary>
        /// Builds the same prompt as DisplayError, but without the GPRS ID and terminal auth key,
        /// and sends it through ProcessorComm.
        /// </summary>
        private void GetInfo(string strMsg, string strTermID, out string strResult)
        {
            ProcessorRequestParamCrDB requestMsg = new ProcessorRequestParamCrDB();
            RenvoliaPlatform m_Platform;
            ProcessorComm ClntRequest = new ProcessorComm();
            ClientSettings ClientSetup = new ClientSettings();
            ClientSettings.CRDBParam objCrDBSetup = new ClientSettings.CRDBParam();
            if (!GlobalParams.Platforms.TryGetValue(GlobalParams.TABLEPAYSetup.Provider, out m_Platform))
            {
                strResult = "";
                return;
            }
            // strResult is set to empty on both the missing-platform path and this one.
            strResult = "";
            GlobalParams.LaunchProviderProcessor(m_Platform);
            ClntRequest.HostIP = Environment.MachineName;
            ClntRequest.HostPort = m_Platform.PlatformPort;
            objCrDBSetup = ClientSetup.GetTerminalSettingByID(this.strTermID);
            requestMsg.Action = "42";
            if (objCrDBSetup.DeviceCommType == PinPadCommType.TCPIP)
                requestMsg.CompType = objCrDBSetup.TermIP;
            else
                requestMsg.CompType = PinPadCommType.COM.ToString().ToUpper();
            requestMsg.SerialPort = objCrDBSetup.PortNumber.ToString();
            requestMsg.TransTO = GlobalParams.ClientTimeoutFromTimeout(GlobalParams.PAYLSetup.CrDbTransTimeOut).ToString();
            requestMsg.CustomValue.Input.Prompt = strMsg;
            requestMsg.CustomValue.Input.Default = "";
            requestMsg.CustomValue.Input.InputType = "i";
            requestMsg.CustomValue.Input.Length = "";
            requestMsg.CustomValue.Input.Mask = "";
            Logger.WriteDebugLog(requestMsg.SerializeRequest());
            ClntRequest.SendRequest2(requestMsg.SerializeRequest(),
                GlobalParams.ProviderTransTimeOut(GlobalParams.PAYLSetup.CrDbTransTimeOut));
        }
    }
}
