/*
 * Processes the one request row m_Request[0] and writes its outcome into m_Response[0]; both
 * methods here report results only through that shared row. ProcessMsgRequest first rejects a sale
 * or refund that falls short of a register's queued gift card total, then finds the provider
 * platform and branches on action_type. Some codes are answered without the device. Voids, returns
 * and tip adjusts first load the original transaction through GetCrDbTransInfo. Every other
 * request has its terminal resolved and checked, is compiled and sent to the local provider
 * processor, and its reply is parsed before receipts, amounts and acknowledgement state are set.
 * GetCrDbTransInfo either copies a stored transaction into the response or hands the loaded row
 * back to the caller, depending on whether the caller passed a table.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Xml.XPath;
using System.Xml;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.IO.Ports;
using System.Security.Cryptography;
using ca.renvolia.SynoRex;
using Global = ca.renvolia.SynoRex.Global;
using ZenbeVia;
using PayLComm;

using BeldeTra.dtsPAYLinqSettingsTableAdapters;
using PayLTool;
using Newtonsoft.Json;

namespace BeldeTra
{
    partial class CrDbMsgProcess : IProcessorTrans
    {
        /// <summary>
        /// strServiceType only gates the receipt block after the reply: receipts and the settlement
        /// card type are set only for the default "CRDB". Each early return leaves m_Response[0]
        /// with the code set at that point.
        /// </summary>
        protected internal virtual void ProcessMsgRequest(string strServiceType = "CRDB")
        {
            // dtTmp2 holds the original transaction for refund "10", returns "30"/"32" and tip
            // adjust "05". It is passed to CompileRequestString, and for "30" it is written back
            // to tblResponse after approval. For other actions, such as a sale "00", it stays
            // null.
            dtsRequestRespone.tblResponseDataTable dtTmp2 = null;
            RenvoliaPlatform platformSetup;
            ClientSettings.CRDBParam crdbparam;
            crdbparam = new ClientSettings.CRDBParam();
            // Filled only for refund "10" when a Quanedor platform is configured. It is then
            // forwarded to CompileRequestString.
            string voidedauthcode = string.Empty;
            // Non-null only while a "ROUTE" request is in flight. The finally block relies on that
            // to dispose it and raise the matching end event.
            clsTerminalMsgRoute routeOb = null;
           
            // A sale or refund at a register with queued gift card purchases must be at least
            // their total. The request amount is compared directly with TotalValueOfAllCards: a
            // queued total of 5000 rejects an amount of 4000 with code 11, while 5000 or more goes
            // on.
            if ((m_Request[0].action_type == "00" || m_Request[0].action_type == "10") && TransactionQueueController.HasQueuedGiftCardPurchase(m_Request[0].location, m_Request[0].register))
            {
                #region Check Transaction Amount
                Logger.WriteDebugLog(string.Format("CrDbMsgProcess.ProcessMsgRequest: Pending gift card purchase purchase/refund for location {0}, register {1}", m_Request[0].location, m_Request[0].register));
                GiftCardPurchase purchase = TransactionQueueController.GetQueuedGiftCardPurchases(m_Request[0].location, m_Request[0].register);
                
                if (purchase.TotalValueOfAllCards > m_Request[0].amount)
                {
                    Logger.WriteDebugLog(string.Format("CrDbMsgProcess.ProcessMsgRequest: Credit/Debit transaction amount {0} does not equal pending transaction total {1} at location {0}, register {1}",
                        purchase.TotalValueOfAllCards, m_Request[0].amount, m_Request[0].location, m_Request[0].register));

                    m_Response[0].resp_code = "11";
                    // The total is divided by 100 and formatted with "c", so 2500 shows as 25.00
                    // with the current culture's currency symbol.
                    m_Response[0].resp_msg = string.Format("Register {0} has {1} pending Gift Card transaction(s) totaling {2}.  POS transaction amount must equal or greater than the total of queued transaction(s)", 
                        m_Request[0].register, purchase.GiftCards.Count, (purchase.TotalValueOfAllCards / 100.0).ToString("c"));
                    return;
                }
                #endregion
            }
            
            // The provider name is the key into GlobalParams.Platforms. An unknown name sets code
            // 6, and no terminal, device or receipt work follows.
            if (GlobalParams.Platforms.TryGetValue(m_Request[0].provider, out platformSetup) == false)
            {
                // It's impossible how request platform name could not be found.
                // Must not be done.
                m_Response[0].resp_code = "6";
            }
            else
            {
                GlobalParams.LaunchProviderProcessor(platformSetup);

                //Register number may be missing but can be retrieved
                if (string.IsNullOrWhiteSpace(m_Request[0].register) && !string.IsNullOrWhiteSpace(m_Request[0].location))
                {
                    dtsPAYLinqSettings.tblRegisterDataTable dtTerminal = new dtsPAYLinqSettings.tblRegisterDataTable();
                    BeldeTra.dtsPAYLinqSettingsTableAdapters.tblRegisterTableAdapter taTerminal = new dtsPAYLinqSettingsTableAdapters.tblRegisterTableAdapter();
                    taTerminal.Connection = DBServer.DBCnn;
                    // Loads every register row; the location filter then runs in memory.
                    taTerminal.Fill(dtTerminal);

                    //Find same location
                    if (dtTerminal.Where(x => x.loc_id.Equals(m_Request[0].location)).ToList().Count == 1)
                    {
                        m_Request[0].register = (string)dtTerminal.Where(x => x.loc_id.Equals(m_Request[0].location)).FirstOrDefault()["reg_code"];
                    }
                    taTerminal.Dispose();
                    dtTerminal.Dispose();
                }

                // Cases that return finish without contacting the device. Cases that break go on
                // to the terminal checks and the processor round trip. Any other code gets
                // response code 4.
                switch (m_Request[0].action_type)
                {
                    case "22": // check transaction status
                        // dtTmp2 is still null here. GetCrDbTransInfo therefore copies the stored
                        // transaction into m_Response[0] with code 0 and sets dtTmp2 back to null.
                        // An empty or unknown ID gives code 7 or 12 instead.
                        GetCrDbTransInfo(m_Request[0].req_trans_id, ref dtTmp2);
                        return;
                    case "00":
                        break;
                    case "10":
                        {
                            // A non-null table tells GetCrDbTransInfo to hand back the loaded
                            // original row rather than copy it into the response. This empty table
                            // is replaced by the lookup result, not filled.
                            dtTmp2 = new dtsRequestRespone.tblResponseDataTable();

                            //This logic must remain device agnostic so that it will still work in case we use more than Quanedor
                            if (GlobalParams.Platforms.Where(x => x.Value.ID.Equals("Quanedorcrdb", StringComparison.InvariantCultureIgnoreCase)).ToList().Count > 0 ||
                                GlobalParams.Platforms.Where(x => x.Value.ID.Equals("Quanedortable", StringComparison.InvariantCultureIgnoreCase)).ToList().Count > 0)
                            {
                                //These platforms flags the response for return void, look at last approved response 
                                string sql = string.Format("SELECT [provider_trans_id] FROM [tblResponse] WHERE [setForReturn]=1 AND [processed_amt]={0}", m_Request[0].amount);
                                // The check looks for any configured Quanedor platform, not only
                                // the one serving this request. A flagged response is matched by
                                // processed amount, and only a single match is used. Two flagged
                                // responses with the same amount therefore fall through to
                                // RefundAuthorizationNumber.
                                DataTable dt = DBServer.RunSelectSQL(sql);
                                if (dt.Rows.Count == 1)
                                {
                                    // The matched provider_trans_id becomes the auth code passed
                                    // to CompileRequestString. Its setForReturn flag is cleared so
                                    // a later refund of the same amount cannot match it again. A
                                    // failure to clear is only logged, and the refund goes on.
                                    voidedauthcode = (string)dt.Rows[0][0];
                                    string sqlupdate = string.Empty;
                                    try
                                    {
                                        sqlupdate = string.Format("UPDATE [tblResponse] SET [setForReturn]=0 WHERE [provider_trans_id]='{0}'", (voidedauthcode ?? string.Empty).Replace("'", "''"));
                                        DBServer.ExecuteNonQuery(sqlupdate, null);
                                    }
                                    catch (Exception ex)
                                    {
                                        Logger.WriteErrorLog(string.Format("Exception attempting to clear setForReturn flags\r\n{0}\r\n{1}", sqlupdate, ex.ToString()));
                                    }
                                }
                                else if (!string.IsNullOrWhiteSpace(PAYLinqSvc.m_RuntimeConfiguration.RefundAuthorizationNumber))
                                {
                                    // The runtime value is used once: it is read and then blanked
                                    // so the next refund does not pick it up.
                                    voidedauthcode = PAYLinqSvc.m_RuntimeConfiguration.RefundAuthorizationNumber;
                                    PAYLinqSvc.m_RuntimeConfiguration.RefundAuthorizationNumber = string.Empty;
                                }
                            }

                            // Loads the original by trans_id_to_void. On success, dtTmp2 refers to
                            // the looked-up table holding that row.
                            GetCrDbTransInfo(m_Request[0].trans_id_to_void, ref dtTmp2);
                            if (dtTmp2 != null)
                            {
                                // An original that already failed, was voided or was reversed
                                // needs no device action. The refund is reported as success, code
                                // 0, without contacting the processor.
                                if (dtTmp2[0].acked == (int)Global.GlobalEnums.Acknowledge.Failed ||
                                 dtTmp2[0].acked == (int)Global.GlobalEnums.Acknowledge.Voided ||
                                 dtTmp2[0].acked == (int)Global.GlobalEnums.Acknowledge.Reversed)
                                {
                                    m_Response[0].resp_code = "0";
                                    return;
                                }

                                // Marks the row Voided only in memory and copies its terminal_no,
                                // so the refund goes to the terminal that took the original. This
                                // case does not save the row.
                                dtTmp2[0].acked = (int)Global.GlobalEnums.Acknowledge.Voided;
                                m_Request[0].terminal_no = dtTmp2[0].terminal_no;
                            }
                        }
                        break;
                    case "30":
                    case "32":
                        // As for refunds, the non-null table makes GetCrDbTransInfo return the
                        // original row to this method.
                        dtTmp2 = new dtsRequestRespone.tblResponseDataTable();
                        // On Calmevik platforms, a return with no original ID gets one from
                        // GetReferenceID. The request row is then saved with it, so the stored
                        // request carries the same trans_id_to_void used for the lookup below.
                        if (string.IsNullOrEmpty(m_Request[0].trans_id_to_void))
                        {
                            //For Calmevik - get a reference ID(PayL trans_id) to make sure Return works
                            if (platformSetup.ID.IndexOf("CALMEVIK") >= 0)
                            {
                                Logger.WriteDebugLog("CalmeVik get reference id");
                                string strTransID = string.Empty;
                                GetReferenceID(ref strTransID);
                                if (strTransID != string.Empty)
                                {
                                    Logger.WriteDebugLog("trans_id_to_void: " + strTransID);
                                    dtsRequestResponeTableAdapters.tblRequestTableAdapter taReqXs = new dtsRequestResponeTableAdapters.tblRequestTableAdapter();
                                    DBServer DBReqXs = new DBServer();

                                    taReqXs.Connection = DBServer.DBCnn;
                                    m_Request[0].trans_id_to_void = strTransID;
                                    // The shared connection is opened and closed explicitly around
                                    // the Update of m_Request.
                                    taReqXs.Connection.Open();
                                    taReqXs.Update(m_Request);  
                                    taReqXs.Connection.Close();
                                    taReqXs.Dispose();
                                    Logger.WriteDebugLog("m_request updated");
                                }
                            
                            }                        
                        }

                        // Loads the original for both return codes before the platform-specific
                        // checks below.
                        GetCrDbTransInfo(m_Request[0].trans_id_to_void, ref dtTmp2);
                        //Added for FDMS device (Vault) to stop return transactions if the record is too old 
                        if (platformSetup.ID == "FDATA" && platformSetup.FileName.Contains("iCT250"))
                        {
                            //Get the last trans_no 
                            DataTable lastrecord = DBServer.RunSelectSQL(string.Format("SELECT TOP 1 [trans_no] FROM [tblResponse] WHERE [terminal_no]='{0}' ORDER BY [payl_trans_id] DESC", (m_Request[0].terminal_no ?? string.Empty).Replace("'", "''")));
                            // On this FDATA terminal a void or return is allowed only against the
                            // terminal's most recent trans_no.
                            if (!(lastrecord.Rows.Count != 0 && lastrecord.Rows[0][0] != DBNull.Value && Convert.ToString(lastrecord.Rows[0][0]) == m_Request[0].trans_id_to_void))
                            {
                                // Code 19 stops the request before the device is contacted. The
                                // terminal's latest trans_no is compared as text with
                                // trans_id_to_void. If the last trans_no is 1042, only "1042" is
                                // accepted, and a terminal with no stored rows rejects every
                                // return.
                                m_Response[0].resp_code = "19";
                                m_Response[0].resp_msg = "Void not supported for previous transactions";
                                return;
                            }
                        }
                        else if (m_Request[0].action_type == "32" && platformSetup.ID == "VFONE-US" && platformSetup.FileName.ToLower().Contains("mx"))
                        {
                            #region VFONE Get the Last transaction before returning
                            //Same as refund, force XML request as a return only for this processor 
                            string sendRequestVFONE = string.Format( "<TRANS><REQUEST_TYPE>{0}</REQUEST_TYPE><ACTION_TYPE>{1}</ACTION_TYPE><LOCATION>{2}</LOCATION>" +
                                                           "<REGISTER>{3}</REGISTER><REQ_TRANS_ID>{4}</REQ_TRANS_ID></TRANS>",
                                                           "00", "56", m_Request[0].location,
                                                           m_Request[0].register, DateTime.Now.Ticks.ToString());

                            // Asks the local service for the terminal's last transaction by
                            // sending an action "56" request of type "00" through TCPClientReq.
                            // The current tick count serves as its req_trans_id, so each query
                            // gets a distinct ID.
                            TCPClientReq clientSocketReqVFONE = new TCPClientReq();
                            clientSocketReqVFONE.ProcessMessage(sendRequestVFONE, false, false);
                            // A fixed 3.5 second pause comes before Success and the reply rows are
                            // read.
                            Thread.Sleep(3500);

                            if (!clientSocketReqVFONE.Success)
                            {
                                m_Response[0].resp_code = "-1";
                                m_Response[0].resp_msg = "Failed to get last Terminal transaction";
                                return;
                            }
                            // The last transaction's provider ID and card type become the original
                            // auth code and charge type that the return is built against.
                            m_Request[0].Orig_Auth_Code = clientSocketReqVFONE.m_Response[0].provider_trans_id;
                            m_Request[0].charge_type = clientSocketReqVFONE.m_Response[0].card_type;
                            dtTmp2 = new dtsRequestRespone.tblResponseDataTable();

                            //We create a local transaction row as if we had processed it locally
                            DataRow row = dtTmp2.NewRow();
                            // No stored original exists for this path, so a response row is built
                            // from the terminal's reply. It gets a tick-count payl_trans_id and
                            // approved-looking fields, so the shared check below treats it like a
                            // loaded original.
                            row[dtTmp2.payl_trans_idColumn] = DateTime.Now.Ticks.ToString();
                            // The reply's amount is in currency units and is stored in cents as a
                            // positive value: "-12.50" gives -1250.0 and then "1250".
                            row[dtTmp2.processed_amtColumn] = Math.Abs(Convert.ToDouble(clientSocketReqVFONE.m_Response[0].processed_amt) * 100).ToString(); // Amount in cents
                            row[dtTmp2.provider_trans_idColumn] = clientSocketReqVFONE.m_Response[0].provider_trans_id;
                            row[dtTmp2.invoice_noColumn] = clientSocketReqVFONE.m_Response[0].invoice_no;
                            row[dtTmp2.locationColumn] = m_Request[0].location;
                            row[dtTmp2.registerColumn] = m_Request[0].register;
                            row[dtTmp2.request_typeColumn] = string.Empty;
                            row[dtTmp2.trans_noColumn] = 0;
                            row[dtTmp2.resp_codeColumn] = "200"; // Assume the transaction is approved, even if the return fails, there's no information on previous transaction, we ought to approve 
                            row[dtTmp2.providerColumn] = "CRDB";
                            row[dtTmp2.payl_trn_timeColumn] = System.DateTime.Now;
                            row[dtTmp2.ackedColumn] = 1;
                            dtTmp2.Rows.Add(row);
                            #endregion
                        }

                        // The same rule as refunds: an original that is already failed, voided or
                        // reversed reports success with no device call. Otherwise it is marked
                        // Voided in memory and its terminal is taken over.
                        if (dtTmp2 != null)
                        {
                            if (dtTmp2[0].acked == (int)Global.GlobalEnums.Acknowledge.Failed ||
                                dtTmp2[0].acked == (int)Global.GlobalEnums.Acknowledge.Voided ||
                                dtTmp2[0].acked == (int)Global.GlobalEnums.Acknowledge.Reversed)
                            {
                                m_Response[0].resp_code = "0";
                                return;
                            }

                            dtTmp2[0].acked = (int)Global.GlobalEnums.Acknowledge.Voided;
                            m_Request[0].terminal_no = dtTmp2[0].terminal_no;
                        }
                        break;
                    case "05":
                        // Tip adjust is allowed only when the configured country is exactly "USA".
                        // Any other value, such as "CAN", gets code 11 and the country in the
                        // message.
                        if (GlobalParams.PAYLSetup.Country != "USA")
                        {
                            m_Response[0].resp_code = "11";
                            m_Response[0].resp_msg = "Tip Adjust not supported for " + GlobalParams.PAYLSetup.Country;
                            return;
                        }
                        dtTmp2 = new dtsRequestRespone.tblResponseDataTable();
                        // The original is found by original_trans_id, not by trans_id_to_void as
                        // for refunds and returns.
                        GetCrDbTransInfo(m_Request[0].original_trans_id, ref dtTmp2);
                        if (dtTmp2 != null)
                        {
                            if (dtTmp2[0].acked == (int)Global.GlobalEnums.Acknowledge.Failed ||
                                dtTmp2[0].acked == (int)Global.GlobalEnums.Acknowledge.Voided ||
                                dtTmp2[0].acked == (int)Global.GlobalEnums.Acknowledge.Reversed)
                            {
                                // Unlike refunds and returns, an original that already failed, was
                                // voided or was reversed makes the tip adjust fail with code 11.
                                m_Response[0].resp_code = "11";
                                m_Response[0].resp_msg = "Transaction has been voided.  Tip Adjust cannot be completed.";
                                return;
                            }

                            // Marking the row Voided and copying terminal_no sends the adjustment
                            // to the original's terminal. The row is not saved by this case.
                            dtTmp2[0].acked = (int)Global.GlobalEnums.Acknowledge.Voided;
                            m_Request[0].terminal_no = dtTmp2[0].terminal_no;
                        }
                        break;
                    case "28":
                        GetNotClosedTerminalList();
                        return;
                    case "51":
                        // "ALL" closes every terminal through CloseAllTerminal and skips the
                        // single-terminal path.
                        if (m_Request[0].terminal_no == "ALL")
                        {
                            CloseAllTerminal(platformSetup);
                            return;
                        }
                        // The terminal ID is taken in this order: terminal_no, then the
                        // location/register mapping through GetTerminalInfo, then entry 2 of
                        // GetIpPortForTerminalId(string.Empty). An exception from that default
                        // lookup is swallowed and leaves TerminalID blank.
                        if (!string.IsNullOrWhiteSpace(m_Request[0].terminal_no))
                        {
                            crdbparam.TerminalID = m_Request[0].terminal_no;
                        }
                        else if (!string.IsNullOrWhiteSpace(m_Request[0].location) && !string.IsNullOrWhiteSpace(m_Request[0].register))
                        {
                            // Invalidate specified TerminalID
                            if (!GetTerminalInfo(ref crdbparam))
                            {
                                // Since TerminalID is unknown for the new specified POI,
                                // Use ViriFone's default TerminalID.
                                try
                                {
                                    crdbparam.TerminalID = TCPClientReq.GetIpPortForTerminalId(string.Empty)[2];
                                    m_Request[0].terminal_no = crdbparam.TerminalID;
                                }
                                catch (Exception)
                                {
                                }
                            }
                        }
                        else
                        {
                            // POS may not specify t/t number instead of terminal_no and location and register. HOSTDMCL-123
                            try
                            {
                                crdbparam.TerminalID = TCPClientReq.GetIpPortForTerminalId(string.Empty)[2];
                                m_Request[0].terminal_no = crdbparam.TerminalID;
                            }
                            catch (Exception)
                            {
                            }
                        }
                        // The close carries the batch number taken from the last stored
                        // transaction.
                        m_Request[0].batch_no = GetBatchNumberFromLastTransaction(); //HOSTDMCL-163 not considered
                        break;
                    case "58":
                        if (m_Request[0].terminal_no == "ALL")
                        {
                            // "ALL" is handed to AutoCloseAllTerminal, which replaces the
                            // single-terminal path.
                            AutoCloseAllTerminal(platformSetup);
                            return;
                        }

                        // Same fallback as action "51", without the location/register step.
                        if (!string.IsNullOrWhiteSpace(m_Request[0].terminal_no))
                        {
                            crdbparam.TerminalID = m_Request[0].terminal_no;
                        }
                        else
                        {
                            // POS may not specify t/t number instead of terminal_no and location and register. HOSTDMCL-123
                            try
                            {
                                crdbparam.TerminalID = TCPClientReq.GetIpPortForTerminalId(string.Empty)[2];
                                m_Request[0].terminal_no = crdbparam.TerminalID;
                            }
                            catch (Exception)
                            {
                            }
                        }
                        m_Request[0].batch_no = GetBatchNumberFromLastTransaction(); //HOSTDMCL-163 not considered
                        break;
                    case "55":
                        // Same terminal resolution as action "58", with no "ALL" option.
                        if (!string.IsNullOrWhiteSpace(m_Request[0].terminal_no))
                        {
                            crdbparam.TerminalID = m_Request[0].terminal_no;
                        }
                        else
                        {
                            // POS may not specify t/t number instead of terminal_no and location and register. HOSTDMCL-123
                            try
                            {
                                crdbparam.TerminalID = TCPClientReq.GetIpPortForTerminalId(string.Empty)[2];
                                m_Request[0].terminal_no = crdbparam.TerminalID;
                            }
                            catch (Exception)
                            {
                            }
                        }
                        m_Request[0].batch_no = GetBatchNumberFromLastTransaction(); //HOSTDMCL-163 not considered
                        break;
                    case "52":
                        // Handled entirely by CloseProcesser; no terminal checks or device request
                        // follow.
                        CloseProcesser(platformSetup);
                        return;
                    // These codes need no preparation and go straight to the terminal checks and
                    // processor round trip.
                    case "29":
                        break;
                    case "31":
                        break;
                    case "56":
                        break;
                    case "04":
                        break;
                    case "17":
                        break;
                    case "18":
                        break;
                    default:
                        // Code 4 is returned for an action_type not listed above.
                        m_Response[0].resp_code = "4";
                        return;
                }
                // Runs for every action that reaches this point and fills crdbparam with the
                // terminal's connection settings. A false result ends the request with
                // m_Response[0] as it stands.
                if (GetTerminalInfo(ref crdbparam) == false)
                {
                    return;
                }

                // A blank TerminalID skips both the active check and the last-used update. The
                // request still goes ahead.
                if (!string.IsNullOrWhiteSpace(crdbparam.TerminalID))
                {
                    if (! GlobalParams.IsTerminalIdActive(crdbparam.TerminalID))
                    {
                        m_Response[0].resp_code = "416";
                        m_Response[0].resp_msg = "Payment terminal is inactive";
                        return;
                    }
                    GlobalParams.UpdateTerminalLastUsedDate(crdbparam.TerminalID);
                }

                // Marks the terminal Busy using terminal_no, which the cases above may have filled
                // from the original transaction or the default lookup.
                GlobalParams.SetTerminalUsageType(m_Request[0].terminal_no, usageType: Global.GlobalEnums.TerminalUsageTypes.Busy);
                // The request goes to the provider processor started earlier, on this machine and
                // the platform's port.
                ProcessCom.HostIP = "127.0.0.1";
                ProcessCom.HostPort = platformSetup.PlatformPort;
                routeOb = null; // Only if endpoint is special route
                try
                {
                    try
                    {
                        #region Device Comm
                        // For "ROUTE" requests, clsTerminalMsgRoute gets the terminal's IP, port
                        // and RemoteClient. crdbparam is then pointed at this machine's host name
                        // and the route's random port, so the request compiled below is addressed
                        // there. The begin event raised here is paired with the end event in
                        // finally.
                        if (m_Request[0].Ismsg_src_typeNull() == false && m_Request[0].msg_src_type.ToUpper() == "ROUTE")
                        {
                            // If endpoint is special route, Get alternative target setting from inner table
                            routeOb = new clsTerminalMsgRoute(crdbparam.TermIP, crdbparam.PortNumber, RemoteClient);
                            crdbparam.TermIP = Dns.GetHostEntry(Environment.MachineName).HostName;
                            crdbparam.PortNumber = routeOb.RandomPort;
                            RaiseMsgEvent(new SubSystemComEvengArg()
                            {
                                EventType = SubSystemComEvengArg.MsgEventType.SubSystemHandleComBegin
                            });
                        }
                        if (m_Request[0].action_type == "52")
                        {
                            ProcessCom.CancelProcComm = true;
                        }
                        // Stage texts are passed to UpdateFailResponse before sending and again
                        // after the reply, in that order.
                        UpdateFailResponse("Request has been sent to processor");
                        // The same timeout, derived from CrDbTransTimeOut, is given to both the
                        // compiled request and the send.
                        string strRequest = CompileRequestString(platformSetup, crdbparam, dtTmp2, GlobalParams.ProviderTransTimeOut(GlobalParams.PAYLSetup.CrDbTransTimeOut), voidedauthcode);
                        ProcessCom.SendRequest2(strRequest, GlobalParams.ProviderTransTimeOut(GlobalParams.PAYLSetup.CrDbTransTimeOut));
                        if (m_Request[0].action_type == "52")
                        {
                            UpdateFailResponse("No response has been received from the processor");
                            if (crdbparam.DeviceCommType == MiscCommProp.PinPadCommType.SSL)
                            {
                                CloseProcesser(platformSetup);
                                return;
                            }
                        }
                        #endregion
                        UpdateFailResponse("Response received from processor");
                        // The "&#13;" entity is turned back into a carriage return before parsing,
                        // so multi-line fields keep their line breaks.
                        ParseResponse(ProcessCom.TransResponse.Replace("&#13;", "\r"), crdbparam.TerminalID);

                        #region Processor/Device Type Handling
                        try
                        {
                            // Reparses the same reply as XML. When RespInfo has a DeviceProcessor
                            // element, it and DeviceType are both stored. Any error, including a
                            // reply that is not XML or lacks RespInfo, is ignored and does not
                            // change the transaction result.
                            XmlDocument doc = new XmlDocument { InnerXml = ProcessCom.TransResponse.Replace("&#13;", "\r") };
                            XmlNode xn = doc["RespInfo"];

                            if (xn["DeviceProcessor"] != null)
                            {
                                DBConnector.SetPFADeviceProcessor(xn["DeviceProcessor"].InnerText);
                                DBConnector.SetPFADeviceType(xn["DeviceType"].InnerText);
                            }

                        }
                        catch (Exception)
                        {
                        }
                        #endregion

                        #region Response Handling
                        //copy response info to request info
                        if (strServiceType == "CRDB"  &&  m_Response[0].resp_code != "300")
                        {
                            // Receipts are made only for the default service type, only when the
                            // code is not "300", and only when CreateReceipt allows this request
                            // and action type.
                            if (GlobalParams.CreateReceipt(m_Request[0].request_type, m_Request[0].action_type))
                            {
                                // When failed responses were gathered, their receipt is built
                                // first, whatever the final code is.
                                if (m_FailedResponses != null) // HOSTDMCL-335
                                {
                                    BuildFailedResponseReceipt(crdbparam);
                                }

                                //honor terminal specific receipt settings
                                if (m_Response[0].resp_code == "0")
                                {
                                    // A receipt is built locally, with 38 passed as is, when
                                    // terminal receipts are off or the terminal sent neither copy.
                                    // Otherwise a single returned copy is mirrored into the
                                    // missing one: customer text with no merchant text gives the
                                    // merchant the same text.
                                    if (!GlobalParams.UseTerminalReceipts || (string.IsNullOrWhiteSpace(m_Response[0].recpt_customer) && string.IsNullOrWhiteSpace(m_Response[0].recpt_merchant)))
                                    {
                                        BuildApprovedReceipt(crdbparam, 38);
                                    }
                                    else
                                    {
                                        if (!string.IsNullOrWhiteSpace(m_Response[0].recpt_customer) && string.IsNullOrWhiteSpace(m_Response[0].recpt_merchant))
                                        {
                                            m_Response[0].recpt_merchant = m_Response[0].recpt_customer;
                                        }
                                        else if (string.IsNullOrWhiteSpace(m_Response[0].recpt_customer) && !string.IsNullOrWhiteSpace(m_Response[0].recpt_merchant))
                                        {
                                            m_Response[0].recpt_customer = m_Response[0].recpt_merchant;
                                        }
                                    }
                                }
                                else //HOSTDMCL-205 calmevik
                                {
                                    // The declined receipt is built only when there were no failed
                                    // responses, since BuildFailedResponseReceipt above has
                                    // already handled that case.
                                    if (m_FailedResponses == null)
                                    {
                                        if (!GlobalParams.UseTerminalReceipts || (string.IsNullOrWhiteSpace(m_Response[0].recpt_customer) && string.IsNullOrWhiteSpace(m_Response[0].recpt_merchant)))
                                        {
                                            BuildDeclinedReceipt(crdbparam);
                                        }
                                        else
                                        {
                                            if (!string.IsNullOrWhiteSpace(m_Response[0].recpt_customer) && string.IsNullOrWhiteSpace(m_Response[0].recpt_merchant))
                                            {
                                                m_Response[0].recpt_merchant = m_Response[0].recpt_customer;
                                            }
                                            else if (string.IsNullOrWhiteSpace(m_Response[0].recpt_customer) && !string.IsNullOrWhiteSpace(m_Response[0].recpt_merchant))
                                            {
                                                m_Response[0].recpt_customer = m_Response[0].recpt_merchant;
                                            }
                                        }
                                    }
                                }
                                // Only leading and trailing lines that are blank or whitespace are
                                // removed; inner blank lines stay. For example "\r\n\r\nTOTAL\r\n
                                // \r\n" splits into "", "", "TOTAL", " ", "" and joins back to
                                // "TOTAL".
                                if (GlobalParams.TrimReceiptHeaderFooterBlankLines)
                                {
                                    //erase all blank lines at the beginning and then again at the end of the receipt
                                    if (m_Response[0].recpt_merchant != null)
                                    {
                                        var result = m_Response[0].recpt_merchant.Split(new string[] { "\r\n" }, StringSplitOptions.None).ToList();

                                        while (result.Count > 0 && string.IsNullOrWhiteSpace(result[0]))
                                        {
                                            result.RemoveAt(0);
                                        }

                                        while (result.Count > 0 && string.IsNullOrWhiteSpace(result[result.Count - 1]))
                                        {
                                            result.RemoveAt(result.Count - 1);
                                        }
                                        m_Response[0].recpt_merchant = string.Join("\r\n", result);
                                    }

                                    if (m_Response[0].recpt_customer != null)
                                    {
                                        var result = m_Response[0].recpt_customer.Split(new string[] { "\r\n" }, StringSplitOptions.None).ToList();

                                        while (result.Count > 0 && string.IsNullOrWhiteSpace(result[0]))
                                        {
                                            result.RemoveAt(0);
                                        }

                                        while (result.Count > 0 && string.IsNullOrWhiteSpace(result[result.Count - 1]))
                                        {
                                            result.RemoveAt(result.Count - 1);
                                        }

                                        m_Response[0].recpt_customer = string.Join("\r\n", result);
                                    }
                                }
                                // The gift card text is appended after trimming, so the "\r\n\r\n"
                                // separator keeps one blank line between it and the card receipt.
                                if (!m_Response[0].Isrecpt_giftcardNull())
                                {
                                    m_Response[0].recpt_customer += string.Format("\r\n\r\n{0}", m_Response[0].recpt_giftcard);
                                    m_Response[0].recpt_merchant += string.Format("\r\n\r\n{0}", m_Response[0].recpt_giftcard);
                                }
                            }
                            else if (m_Request[0].action_type == "51" ||
                                     m_Request[0].action_type == "55")
                            {
                                // Settlement actions "51" and "55" report card type "N/A" when
                                // CreateReceipt returns false.
                                m_Response[0].card_type = "N/A";
                            }
                        }
                        
                        //Remove surcharge, tip and donation from processed amount when payments are not combined
                        PayLTool.PayLLogger.WriteCommMsg(string.Format("Combine Total/Tip/Surcharge/Donation => {0}", GlobalParams.PAYLSetup.CombinePayment));
                        // When payments are not combined, the extras are subtracted from the
                        // processed amount. For example, processed 1500 with surcharge 100, tip
                        // 200 and no donation becomes 1200.
                        if (!GlobalParams.PAYLSetup.CombinePayment)
                        {
                            PayLTool.PayLLogger.WriteCommMsg("CrDbMsgProcess.ProcessMsgRequest: Combine Tip/Surcharge/Donation disabled, removing from approved amount");
                            // Int32.Parse throws on a blank or non-numeric amount. The outer catch
                            // then logs the exception, and the gift card and acknowledgement steps
                            // below are skipped.
                            var ProcessedAmount = Int32.Parse(m_Response[0].processed_amt);

                            if (!m_Response[0].IssurchargeNull() && !string.IsNullOrWhiteSpace(m_Response[0].surcharge))
                            {
                                PayLTool.PayLLogger.WriteCommMsg(string.Format("CrDbMsgProcess.ProcessMsgRequest: Subtracting surcharge {0}", m_Response[0].surcharge));
                                ProcessedAmount -= Int32.Parse(m_Response[0].surcharge);
                            }

                            if (!m_Response[0].Istip_amtNull() && !string.IsNullOrWhiteSpace(m_Response[0].tip_amt))
                            {
                                PayLTool.PayLLogger.WriteCommMsg(string.Format("CrDbMsgProcess.ProcessMsgRequest: Subtracting tip {0}", m_Response[0].tip_amt));
                                ProcessedAmount -= Int32.Parse(m_Response[0].tip_amt);
                            }

                            if (!m_Response[0].IsdonationNull() && !string.IsNullOrWhiteSpace(m_Response[0].donation))
                            {
                                PayLTool.PayLLogger.WriteCommMsg(string.Format("CrDbMsgProcess.ProcessMsgRequest: Subtracting donation {0}", m_Response[0].donation));
                                ProcessedAmount -= Int32.Parse(m_Response[0].donation);
                            }

                            PayLTool.PayLLogger.WriteCommMsg(string.Format("Updating Processed Amount from {0} => {1}", m_Response[0].processed_amt, ProcessedAmount));
                            m_Response[0].processed_amt = ProcessedAmount.ToString();
                        }
                        
                        if (m_Response[0].resp_code == "0")
                        {
                            // After approval, a sale or refund with queued gift cards is checked
                            // again against the amount actually approved.
                            if ((m_Request[0].action_type == "00" || m_Request[0].action_type == "10") &&
                                TransactionQueueController.HasQueuedGiftCardPurchase(m_Request[0].location, m_Request[0].register))
                            {
                                #region Check Transaction Amount
                                Logger.WriteDebugLog(string.Format("CrDbMsgProcess.ProcessMsgRequest: Pending gift card purchase purchase/refund for location {0}, register {1}", m_Request[0].location, m_Request[0].register));
                                GiftCardPurchase purchase = TransactionQueueController.GetQueuedGiftCardPurchases(m_Request[0].location, m_Request[0].register);

                                double approvalAmount;
                                // A processed amount that cannot be parsed counts as 0.
                                if(!double.TryParse(m_Response[0].processed_amt, out approvalAmount))
                                {
                                    approvalAmount = 0.0;
                                }
                                
                                // The queued cards are completed only when the approved amount is
                                // strictly greater than their total. With a total of 5000 and an
                                // approval of 6000 they complete; an approval of 4000 goes to the
                                // void branch.
                                if (purchase.TotalValueOfAllCards < approvalAmount)
                                {
                                    Logger.WriteDebugLog(string.Format("CrDbMsgProcess.ProcessMsgRequest: Credit/Debit equals total for gift card purchase/refund for location {0}, register {1}, authorizing {2} Gift Cards",
                                        purchase.TotalValueOfAllCards, m_Request[0].amount, m_Request[0].location, m_Request[0].register, purchase.GiftCards.Count));

                                    string GiftCardReciept = string.Empty;
                                    try
                                    {
                                        GiftCardReciept = TransactionQueueController.CompleteQueuedGiftCardPurchase(m_Request[0].location, m_Request[0].register, m_Request[0].req_trans_id, m_Request[0].cashier);
                                    }
                                    catch (Exception e)
                                    {

                                        // Try voiding CCD transaction
                                        Thread.Sleep(3000);
                                       
                                        // If completion throws, a void of the approved card
                                        // payment is tried after a three second pause. The
                                        // response then carries code 11 and the exception's
                                        // message.
                                        if (AutoVoidPartialApproval())
                                        {
                                            m_Response[0].resp_code = "114";
                                            m_Response[0].resp_msg = string.Format("Partial payments not supported (available funds {0})", (Convert.ToDouble(m_Response[0].processed_amt) / 100.0).ToString("F2"));
                                        }
                                        m_Response[0].resp_code = "11";
                                        m_Response[0].resp_msg = e.Message;
                                        return;
                                    }
                                    
                                    // The gift card receipt returned by
                                    // CompleteQueuedGiftCardPurchase is appended to both the
                                    // customer and merchant copies.
                                    m_Response[0].recpt_customer += GiftCardReciept;
                                    m_Response[0].recpt_merchant += GiftCardReciept;
                                }
                                else
                                {
                                    // Try voiding CCD transaction
                                    Thread.Sleep(3000);
                                    // Code 114 reports the approved amount in currency units, so
                                    // processed_amt "1234" shows as "12.34". A void that does not
                                    // succeed gives code 11 instead.
                                    if (AutoVoidPartialApproval())
                                    {
                                        m_Response[0].resp_code = "114";
                                        m_Response[0].resp_msg = string.Format("Partial payments not supported (available funds {0})", (Convert.ToDouble(m_Response[0].processed_amt) / 100.0).ToString("F2"));
                                    }
                                    else
                                    {
                                        m_Response[0].resp_code = "11";
                                        m_Response[0].resp_msg = string.Format("Could not void transaction.");
                                    }
                                    return;
                                }
                                #endregion
                            }
                            else if (m_Request[0].action_type == "51" ||
                                     m_Request[0].action_type == "55" ||
                                     m_Request[0].action_type == "32")
                            {
                                // Approved settlements "51"/"55" and returns "32" are acknowledged
                                // at once.
                                m_Response[0].acked = (int)Global.GlobalEnums.Acknowledge.Acknowledged;
                            }
                            else
                            {
                                // Other approvals are acknowledged only when ImmediateCommit
                                // allows it for this action. For a "30" return, the original row
                                // marked Voided earlier is saved to tblResponse.
                                if (GlobalParams.ImmediateCommit("CRDB", m_Request[0].action_type)) m_Response[0].acked = (int)Global.GlobalEnums.Acknowledge.Acknowledged;
                                if (m_Request[0].action_type == "30")
                                {
                                    using (dtsRequestResponeTableAdapters.tblResponseTableAdapter ta = new dtsRequestResponeTableAdapters.tblResponseTableAdapter())
                                    {
                                        ta.Connection = DBServer.DBCnn;
                                        ta.Update(dtTmp2);
                                    }
                                }
                            }
                        }
                        else
                        {
                            // A non-approved result is only logged; the parsed response is left as
                            // the reply.
                            Logger.WriteDebugLog("CrDbMsgProcess.ProcessMsgRequest: failed with response code " + m_Response[0].resp_code);
                        }
                        #endregion
                    }
                    catch (System.Threading.ThreadAbortException)
                    {
                    }
                    catch (Exception e)
                    {
                        // Any other exception, including amount parse errors above, is logged, and
                        // the response keeps the values it had at that point.
                        Logger.WriteLog(e);
                    }
                }
                finally
                {
                    // Runs on every exit from the device section, including the early return for
                    // action "52". A route created above is disposed, and the end event raised
                    // matches the begin event.
                    if (routeOb != null)
                    {
                        routeOb.Dispose();
                        RaiseMsgEvent(new SubSystemComEvengArg()
                        {
                            EventType = SubSystemComEvengArg.MsgEventType.SubSystemHandleComEnd
                        });
                    }
                }
            }
        }

        /// <summary>
        /// dtTrans might be updated.
        /// Once it is seemed to be unused, dtTrans might be disposed.
        /// It might be used to update Responses, update Requests or do no update.
        /// </summary>
        internal void GetCrDbTransInfo(string TransID, ref dtsRequestRespone.tblResponseDataTable dtTrans)
        {
            // Declared outside try so the finally block can dispose the adapter on every exit
            // path.
            dtsRequestResponeTableAdapters.tblResponseTableAdapter taRes = null;

            // Records whether the caller passed a table. True means the loaded row is returned to
            // the caller, who then owns it. False means results go only into m_Response[0] and the
            // table is disposed.
            bool stillInUse = false;

            try
            {
                // An empty ID sets code 7 and leaves dtTrans as passed. A caller's pre-made table
                // therefore comes back empty, not null.
                if (string.IsNullOrEmpty(TransID))
                {
                    //HOSTDMCL-865 added res code 7
                    m_Response[0].resp_code = "7";
                    return;
                }

                if (dtTrans == null)
                {
                    stillInUse = false;
                    dtTrans = new dtsRequestRespone.tblResponseDataTable();
                }
                else stillInUse = true;

                // Whatever connection DBServer.DBCnn returns is disposed when this using block
                // ends.
                using (SqlConnection dbConnection = DBServer.DBCnn)
                {
                    taRes = new dtsRequestResponeTableAdapters.tblResponseTableAdapter();

                    taRes.Connection = dbConnection;

                    // GetTransByPayLID returns a new table that replaces dtTrans through the ref
                    // parameter. A table supplied by the caller is not filled.
                    dtTrans = taRes.GetTransByPayLID(TransID);

                    // No matching row sets code 12. In caller-owned mode, the caller receives this
                    // empty result table rather than null.
                    if (dtTrans.Count == 0)
                    {
                        //HOSTDMCL-865 added res code 12
                        m_Response[0].resp_code = "12";
                        return;
                    }

                    // Only the null-table mode copies fields into the response and sets code 0. In
                    // caller-owned mode, a successful lookup leaves resp_code unchanged.
                    if (!stillInUse)
                    {
                        m_Response[0].invoice_no = dtTrans[0].Isinvoice_noNull() ? string.Empty : dtTrans[0].invoice_no;
                        m_Response[0].provider_trans_id = dtTrans[0].Isprovider_trans_idNull() ? string.Empty : dtTrans[0].provider_trans_id;
                        m_Response[0].trans_date = dtTrans[0].trans_date;
                        m_Response[0].trans_time = dtTrans[0].trans_time;
                        m_Response[0].card_type = dtTrans[0].card_type;
                        m_Response[0].card_no = dtTrans[0].card_no;
                        m_Response[0].processed_amt = dtTrans[0].processed_amt;

                        // Optional fields are copied only when the stored value is not null;
                        // otherwise the response keeps its current value.
                        if (!dtTrans[0].Isprovider_trans_idNull())
                        {
                            m_Response[0].provider_trans_id = dtTrans[0].provider_trans_id;
                        }
                        if (!dtTrans[0].IssequenceNumberNull())
                        {
                            m_Response[0].sequenceNumber = dtTrans[0].sequenceNumber;
                        }
                        if (!dtTrans[0].IstransactionReferenceNumberNull())
                        {
                            m_Response[0].transactionReferenceNumber = dtTrans[0].transactionReferenceNumber;
                        }

                        m_Response[0].resp_code = "0";
                    }
                }
            }
            finally
            {
                if (taRes != null)
                {
                    taRes.Dispose();
                    taRes = null;
                }

                // In null-table mode, the loaded table is disposed and dtTrans is set to null, so
                // the caller's variable is null afterward, as with action "22".
                if (!stillInUse && dtTrans != null)
                {
                    dtTrans.Dispose();
                    dtTrans = null;
                }
            }
        }
    }
}
