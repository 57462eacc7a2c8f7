/*
 * Runs a single gift-card or loyalty transaction for one point-of-sale request row and writes the
 * outcome into one response row. ProcessMsgRequest checks the amount and card, picks a processor
 * platform and launches it, then blocks duplicates and unfinished card transactions. It sends a
 * serialized request to the processor on this machine and maps the XML reply into the response
 * row. Voids go through VoidCardTransaction, which keeps a SQL transaction open until the reply
 * decides commit or rollback. VIP reward cards, whose numbers start with "29", get a
 * percentage-scaled amount and a receipt built from database text by BuildApprovedReceipt.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using BeldeTra.dtsOtherSettingsTableAdapters;
using System.Data.SqlClient;
using ca.renvolia.SynoRex;
using static BeldeTra.ClientSettings;
using System.IO;
using System.Windows.Forms;
using System.Diagnostics;
using System.Data;

namespace BeldeTra
{
    class GiftLoyalMsgProcess : IProcessorTrans
    {
        #region "id member"
        /// <summary>
        /// Only row 0 of each table is used: the request row is read and also rewritten (amount,
        /// provider, card_no, location, register, trans_id_to_void, terminal_no), and the response
        /// row is filled in. Both tables belong to the caller and must each hold at least one row.
        /// </summary>
        dtsRequestRespone.tblRequestDataTable m_Request = null;
        dtsRequestRespone.tblResponseDataTable m_Response = null;
        #endregion
        #region "web service init"
        public ZenbeVia.ProcessorResponseParam ProcessorResponse { get; set; }
        public TCPClientReq RemoteClient { get; set; }
        /// <summary>
        /// Replaced with a new ProcessorComm on every processor call, including the VIP percentage
        /// and balance queries, so after a call it refers to whichever exchange ran last.
        /// </summary>
        public ProcessorComm ProcessCom { get; set; }
        public event EventHandler<SubSystemComEvengArg> SubSystemMsgProcessingEvent;

        /// <summary>
        /// Copies the delegate to a local first, so a handler removed on another thread between the
        /// null check and the call cannot cause a null invocation. When EventSyncInvoke is set,
        /// Invoke runs the handlers through that object, usually on its UI thread, and waits for
        /// them to finish.
        /// </summary>
        private void RaiseMsgEvent(SubSystemComEvengArg e)
        {
            EventHandler<SubSystemComEvengArg> handler = SubSystemMsgProcessingEvent;
            if (handler != null)
            {
                // --------------------- if ISynchronizeInvoke assigned                
                if (EventSyncInvoke != null)
                    EventSyncInvoke.Invoke(handler, new object[] { this, e });
                else // -------------------- use the default Invoke                         
                    handler(this, e);
            }
        }

        public ISynchronizeInvoke EventSyncInvoke { get; set; }

        
        /// <summary>
        /// GiftLoyalMsgProcess constructor
        /// </summary>
        public GiftLoyalMsgProcess(dtsRequestRespone.tblRequestDataTable dtRequest, dtsRequestRespone.tblResponseDataTable dtResponse, List<string> giftCardOrder = null)
        {
            m_Request = dtRequest;
            m_Response = dtResponse;
        }
        #endregion

        #region private methods

        /// <summary>
        /// The outcome is reported only through m_Response[0].resp_code and resp_msg. Each early
        /// return leaves a failure code there, except the void path, whose result
        /// VoidCardTransaction sets. Exceptions are not caught here; the finally block still
        /// settles any open void transaction and closes its connection.
        /// </summary>
        internal void ProcessMsgRequest(string ProviderCode, string ServiceType)
        {
            SqlTransaction VoidTransaction = null;
            SqlConnection oCnnDB = null;
            RenvoliaPlatform platform;
            string err_msg = null;
            int iAmt = 0;
            int iVipOriginalAmount = 0;
            int iVipNewBalance = 0;
            string sVipMemo = string.Empty;
            string sVipNewBalance = string.Empty;

            // Action types 90 and 91 always use the RALNEFEN provider, whatever the request held.
            // They also skip the card and provider check further down.
            if (m_Request[0].action_type == "90" || m_Request[0].action_type == "91")
            {
                m_Request[0].provider = "RALNEFEN";
                ProviderCode = "RALNEFEN";
            }

            try
            {
                //check request
                if ((m_Request[0].action_type != "20") && (m_Request[0].action_type != "21") && (m_Request[0].action_type != "50") && (m_Request[0].action_type != "30"))
                {
                    iAmt = m_Request[0].amount;
                    if (iAmt < 0)
                    {
                        m_Response[0].resp_code = (int)GlobalConstant.m_ResponseCode.Failed_Invalid_Amount_Format + "";
                        return;
                    }
                    //if the amount is 0, some of the transaction are not allowed
                    if (iAmt == 0
                        && ((m_Request[0].action_type == "00") || (m_Request[0].action_type == "10") || (m_Request[0].action_type == "80")
                            || (m_Request[0].action_type == "81") || (m_Request[0].action_type == "01") || (m_Request[0].action_type == "12")
                            || (m_Request[0].action_type == "11")
                            || m_Request[0].action_type == "17"))
                    {
                        m_Response[0].resp_code = (int)GlobalConstant.m_ResponseCode.Failed_Invalid_Amount_Format + "";
                        return;
                    }
                }
                
                string hostCardType = string.Empty;
                // Before a void rewrites the request, trans_id_to_void still holds the payl
                // transaction id, so this first lookup matches provider_trans_id against that
                // value.
                if (!m_Request[0].Istrans_id_to_voidNull() && !string.IsNullOrWhiteSpace(m_Request[0].trans_id_to_void))
                {
                    hostCardType = this.GetOriginalCardType(m_Request[0].trans_id_to_void);
                }

                if (m_Request[0].action_type == "30") //void
                {
                    // The connection has to be open before VoidCardTransaction calls
                    // BeginTransaction on it. The connection stays open, and the transaction
                    // pending, until the finally block at the end of this method.
                    oCnnDB = DBServer.DBCnn;
                    oCnnDB.Open();

                    //pass back amount to check in void
                    if (!VoidCardTransaction(oCnnDB, out iAmt, out VoidTransaction, out ProviderCode))
                    {
                        return;
                    }
                    // trans_id_to_void now holds the provider id, so the card type is looked up with it.
                    hostCardType = this.GetOriginalCardType(m_Request[0].trans_id_to_void);
                }else if (m_Request[0].action_type != "90" && m_Request[0].action_type != "91") {
                    // Because && binds tighter than ||, this rejects two cases. The first is an
                    // empty card number with no queued gift-card redemption for this location and
                    // register. The second is an empty provider when the configured CRDB platform
                    // id does not start with OMNIBRIDGE.
                    if (!string.IsNullOrEmpty(m_Request[0].card_no) == false && !TransactionQueueController.HasQueuedGiftCardRedemption(m_Request[0].location, m_Request[0].register) || (string.IsNullOrEmpty(m_Request[0].provider) && !GlobalParams.CRDBPlatform.ID.StartsWith("OMNIBRIDGE")))
                    {
                        m_Response[0].resp_code = (int)GlobalConstant.m_ResponseCode.Invalid_Cardtype + "";
                        return;
                    }
                }

                //look up platform setting
                if (GlobalParams.Platforms.TryGetValue("GIFT-CAN", out platform) || GlobalParams.Platforms.TryGetValue("GIFT-US", out platform) || GlobalParams.Platforms.TryGetValue("OMNIBRIDGE", out platform) || GlobalParams.Platforms.TryGetValue("OMNIBRIDGE-US", out platform) || GlobalParams.Platforms.TryGetValue(ProviderCode.ToUpper(), out platform))
                {
                    //found: launch processor
                    GlobalParams.LaunchProviderProcessor(platform);
                }
                else
                {
                    m_Response[0].resp_code = (int)GlobalConstant.m_ResponseCode.Failed_Connect_Cant_Find_Provider + "";
                    return;
                }

                // Request type 25 is the VIP rewards path, which only accepts card numbers
                // beginning with "29".
                if (m_Request[0].request_type == "25")
                {
                    if (!m_Request[0].card_no.StartsWith("29"))
                    {
                        m_Response[0].resp_code = (int)GlobalConstant.m_ResponseCode.Failed_Proc_Provider_Not_Responding + "";
                        m_Response[0].resp_msg = "Card Number entered is not a VIP Rewards Card";
                        return;
                    }

                    // Get VIP percentage for the card and store it.
                    int vipPercentage = this.GetVIPRewardPercentage(platform, m_Request[0].card_no);
                    // Only percentages from 1 to 99 are accepted.
                    if (vipPercentage <= 0 || vipPercentage >= 100)
                    {
                        m_Response[0].resp_code = (int)GlobalConstant.m_ResponseCode.Failed_Proc_Provider_Not_Responding + "";
                        m_Response[0].resp_msg = "VIP Reward Percentage is not set for this card";
                        return;
                    }

                    // For a VIP sale (80) or refund (81), the amount sent becomes the reward part
                    // of the sale. For example, amount 1250 cents at 10 percent gives 1250 × 0.10
                    // = 125. The original 1250 is kept for the receipt memo "Pre-tax sale amount:
                    // 12.50".
                    if (m_Request[0].action_type == "80")
                    {
                        iVipOriginalAmount = m_Request[0].amount;
                        iVipNewBalance = Convert.ToInt32(Convert.ToDouble(m_Request[0].amount) * (Convert.ToDouble(vipPercentage) / 100.00));
                        m_Request[0].amount = iVipNewBalance;
                        iAmt = iVipNewBalance;
                        sVipMemo = string.Format("Pre-tax sale amount: {0}", (Convert.ToDouble(iVipOriginalAmount) / 100.00).ToString("F2")); 
                    }

                    if (m_Request[0].action_type == "81")
                    {
                        iVipOriginalAmount = m_Request[0].amount;
                        iVipNewBalance = Convert.ToInt32(Convert.ToDouble(m_Request[0].amount) * (Convert.ToDouble(vipPercentage) / 100.00));
                        m_Request[0].amount = iVipNewBalance;
                        iAmt = iVipNewBalance;
                        sVipMemo = string.Format("Pre-tax refund amount: {0}", (Convert.ToDouble(iVipOriginalAmount) / 100.00).ToString("F2"));
                    }
                }

                //checking duplicate
                if (m_Request[0].request_type != "20" && GlobalParams.CheckDupplicate(m_Request[0].request_type, m_Request[0].action_type))
                {
                    using (dtsRequestResponeTableAdapters.tblResponseTableAdapter taResp = new dtsRequestResponeTableAdapters.tblResponseTableAdapter())
                    {
                        taResp.Connection = DBServer.DBCnn;


                        if (Convert.ToInt32(taResp.CardHaveUnCommitTrans(m_Request[0].location, m_Request[0].register, m_Request[0].trans_no, platform.ID, m_Request[0].card_no)) > 0)
                        {
                            m_Response[0].resp_code = (int)GlobalConstant.m_ResponseCode.Failed_Dupplicate_Transaction + "";
                            return;
                        }
                    }
                }

                string cardNumber = m_Request[0].card_no;
                // Amounts arrive in cents; for example, iAmt 1999 becomes 19.99.
                double amount = Math.Round(iAmt / 100.0, 2);
                GiftCard queuedGiftCardRedemption = null;
                // A redemption queued for this location and register replaces the account number
                // sent to the processor. The request's own card_no is still sent as CardNumber and
                // copied into the response.
                if (TransactionQueueController.HasQueuedGiftCardRedemption(m_Request[0].location, m_Request[0].register))
                {
                    Logger.WriteDebugLog(string.Format("GiftLoyaltyMsgProcess.ProcessMsgRequest: Applying pending gift card redemption for location {0}, register {1}", m_Request[0].location, m_Request[0].register));
                    queuedGiftCardRedemption = TransactionQueueController.GetQueuedGiftCardRedemption(m_Request[0].location, m_Request[0].register);
                    cardNumber = queuedGiftCardRedemption.CardNumber;
                    queuedGiftCardRedemption.RenvoliaTransactionNumber = m_Request[0].payl_trans_id;
                    // The balance is read from the processor in cents and converted. For example,
                    // 1500 becomes 15.00, and a 19.99 purchase is then reduced to 15.00. Only the
                    // decimal amount is capped; iAmt keeps its value.
                    double giftCardBalance = Math.Round(((double)GetGiftCardBalance(platform, cardNumber)) / 100.0, 2);
                    if (giftCardBalance < amount)
                    {
                        Logger.WriteDebugLog(string.Format("GiftLoyaltyMsgProcess.ProcessMsgRequest: Purchase amount {0} exceeds gift card balance {1}, applying whole balance of gift card to purchase for location {2}, register {3}", amount.ToString("F2"), giftCardBalance.ToString("F2"), m_Request[0].location, m_Request[0].register));
                        amount = giftCardBalance;
                    }
                }

                //check if same card got unfinished trans
                if (m_Request[0].action_type == "00" || m_Request[0].action_type == "10")
                {
                    string cmdText = "SELECT COUNT(*) " +
                                     " FROM tblResponse " +
                                     " LEFT OUTER JOIN tblRequest ON tblResponse.payl_trans_id=tblRequest.payl_trans_id " +
                                     " WHERE tblResponse.card_no = @card_no" +
                                     "     AND tblResponse.req_trans_id=@req_trans_id " +
                                     "     AND tblResponse.provider=@provider " +
                                     "     AND tblResponse.action_type<>@action_type" +
                                     "     AND tblRequest.trans_id_to_void IS NULL " +
                                     "     AND tblResponse.acked<>'2'";

                    // COUNT(*) always returns one row, so the scalar is never null here.
                    object tmpCount = LookUpParameterizedValue(cmdText,
                        TextParameter("@card_no", cardNumber),
                        TextParameter("@req_trans_id", m_Request[0].req_trans_id),
                        TextParameter("@provider", m_Request[0].provider),
                        TextParameter("@action_type", m_Request[0].action_type));
                    if (Int32.Parse(Convert.ToString(tmpCount)) > 0)
                    {
                        m_Response[0].resp_code = (int)GlobalConstant.m_ResponseCode.Unfinished_Trans + "";
                        return;
                    }
                }

                //build processor request
                ZenbeVia.ProcessorRequestParam ProcessReq = new ZenbeVia.ProcessorRequestParam();


                // in case of OmniBridge usage, get the Terminal data from ClientSettings
                if (platform.ID.StartsWith("OMNIBRIDGE"))
                {
                    ClientSettings.CRDBParam objCrDBSetup = new CRDBParam();
                    // On failure, GetTerminalInfo has already written the not-authorized code and
                    // message into the response.
                    if (!this.GetTerminalInfo(ref objCrDBSetup))
                        return;                    
                    if (!String.IsNullOrWhiteSpace(objCrDBSetup.TerminalID))
                    {
                        // Check if this terminal is active and allow transactions
                        if (!GlobalParams.IsTerminalIdActive(objCrDBSetup.TerminalID))
                        {
                            m_Response[0].resp_code = (int)GlobalConstant.m_ResponseCode.Failed_Terminal_Inactive + "";
                            m_Response[0].resp_msg = "Payment terminal is inactive";
                            return;
                        }
                        // The terminal's last-used date is updated before the transaction is sent,
                        // so it changes even if the processor later declines.
                        GlobalParams.UpdateTerminalLastUsedDate(objCrDBSetup.TerminalID, null, null);
                        ProcessReq.PathwayId = objCrDBSetup.PathwayId;
                        ProcessReq.TerminalId = objCrDBSetup.TerminalID;
                        ProcessReq.TerminalIp = objCrDBSetup.TermIP;
                        ProcessReq.TerminalPort = objCrDBSetup.PortNumber.ToString();
                    }

                }

                ProcessReq.AccountNumber = cardNumber;
                ProcessReq.Action = m_Request[0].action_type;
                // OMNIBRIDGE platforms receive the amount in cents ("1999"); others receive a
                // two-decimal string ("19.99"). The balance cap above therefore only reaches the
                // non-OMNIBRIDGE form.
                if (platform.ID.StartsWith("OMNIBRIDGE"))
                {
                    ProcessReq.Amount = iAmt.ToString();
                }
                else
                {
                    ProcessReq.Amount = amount.ToString("0.00");
                }
                ProcessReq.ClientRegisterID = platform.GCClientID;
                ProcessReq.VoidTransID = m_Request[0].trans_id_to_void;
                // set the OriginalAuthCode to the ProviderTransId:
                ProcessReq.OriginalAuthCode = m_Request[0].trans_id_to_void;
                ProcessReq.MessageIdentifier = m_Request[0].payl_trans_id;
                ProcessReq.ClientUID = platform.GCHostUser;
                ProcessReq.ClientPwd = platform.GCHostPassword;
                // The same configured timeout goes into the request and into SendRequest2 below.
                ProcessReq.TransTO = GlobalParams.ProviderTransTimeOut(GlobalParams.PAYLSetup.GiftLoyaltyTransTimeOut).ToString();
                ProcessReq.Cashier = m_Request[0].cashier;
                ProcessReq.CurrencyCode = GlobalParams.PAYLSetup.CurrencyCode;
                ProcessReq.LocID = GlobalParams.PAYLSetup.Loc;
                ProcessReq.RegID = m_Request[0].register;
                ProcessReq.POSTransNo = m_Request[0].trans_no.ToString();
                ProcessReq.CardType = hostCardType;
                ProcessReq.CardNumber = m_Request[0].card_no;
                // With no original transaction id on the request, the current POS transaction
                // number is sent in its place.
                if (!m_Request[0].Isoriginal_trans_idNull())
                {
                    ProcessReq.POSTransNoOriginal = m_Request[0].original_trans_id.ToString();
                }
                else
                {
                    ProcessReq.POSTransNoOriginal = m_Request[0].trans_no.ToString();
                }
                ProcessReq.ExpirationDate = m_Request[0].exp_dt;
                ProcessReq.PreAuthReference = m_Request[0].preAuthReference;
                ProcessReq.Memo = sVipMemo;

                if (!string.IsNullOrWhiteSpace(m_Request[0].order))
                {
                    // The order field is a comma-separated list; each piece becomes one entry.
                    ProcessReq.Order.AddRange(m_Request[0].order.Split(','));
                }

                if (!string.IsNullOrWhiteSpace(m_Request[0].customer))
                {
                    // Line breaks are removed from the customer text before it is sent.
                    ProcessReq.Customer = m_Request[0].customer.Replace("\r\n", string.Empty).Trim();
                }

                //create tcp processor com
                ProcessCom = new ProcessorComm();
                // The processor launched above is reached on this machine at the platform's port.
                // SendRequest2 waits up to the timeout, and TransResponse then holds the XML reply
                // that is deserialized below.
                ProcessCom.HostIP = Environment.MachineName;
                ProcessCom.HostPort = platform.PlatformPort;
                ProcessCom.SendRequest2(ProcessReq.SerializeRequest(), GlobalParams.ProviderTransTimeOut(GlobalParams.PAYLSetup.GiftLoyaltyTransTimeOut));

                ZenbeVia.ProcessorResponseParam ProcessResp = new ZenbeVia.ProcessorResponseParam();

                ProcessResp.DeSerializeXMLResponse(ProcessCom.TransResponse);


                // Mapping order: a Renvolia code is used as is. Otherwise the in-process code
                // becomes Failed_Proc_Provider_Not_Responding. Any other code goes through the
                // provider code table, and an empty code is looked up as not-responding. A mapping
                // error message replaces the processor's verbiage.
                if (string.IsNullOrEmpty(ProcessResp.ResponseCode) || ProcessResp.ResponseCode != Convert.ToString((int)GlobalConstant.m_ResponseCode.Successful))
                {
                    if (!string.IsNullOrWhiteSpace(ProcessResp.RenvoliaResponseCode))
                    {
                        try
                        {
                            m_Response[0].resp_code = ProcessResp.RenvoliaResponseCode;
                        }
                        catch (Exception e)
                        {
                            Logger.WriteErrorLog(e.ToString());
                        }
                    }
                    else
                        if (ProcessResp.ResponseCode != Convert.ToString((int)GlobalConstant.m_ResponseCode.Transaction_is_in_process))
                        {
                            // Looks the code up in the provider's code table for this action type,
                            // with Failed_Proc_Provider_Not_Responding as the default. A non-empty
                            // err_msg from the lookup takes the place of the processor's verbiage.
                            m_Response[0].resp_code = DBServer.PayLinqRespCodeFromProviderCode(ProviderCode, (string.IsNullOrEmpty(ProcessResp.ResponseCode) ? Convert.ToString((int)GlobalConstant.m_ResponseCode.Failed_Proc_Provider_Not_Responding) : ProcessResp.ResponseCode), m_Request[0].action_type, Convert.ToString((int)GlobalConstant.m_ResponseCode.Failed_Proc_Provider_Not_Responding), out err_msg);

                            if (string.IsNullOrEmpty(err_msg))
                                m_Response[0].resp_msg = (string.IsNullOrEmpty(ProcessResp.Verbiage) ? "" : ProcessResp.Verbiage);
                            else
                                m_Response[0].resp_msg = err_msg;
                        }
                        else
                        {
                            m_Response[0].resp_code = (int)GlobalConstant.m_ResponseCode.Failed_Proc_Provider_Not_Responding + "";
                            m_Response[0].resp_msg = (string.IsNullOrEmpty(ProcessResp.Verbiage) ? "" : ProcessResp.Verbiage);
                        }
                }
                else
                {
                    m_Response[0].resp_code = (int)GlobalConstant.m_ResponseCode.Successful + "";
                    m_Response[0].resp_msg = (string.IsNullOrEmpty(ProcessResp.Verbiage) ? "" : ProcessResp.Verbiage);
                }
                // card_code is looked up with the raw card type, while card_type below is looked
                // up after RENVOLIA is replaced.
                m_Response[0].card_code = DBServer.ClientCodeFromPayLinqCardCode(ProcessResp.CardType);
                // Empty reply fields are stored as null rather than as empty strings. Both receipt
                // copies start from the same TerminalReceipt text.
                m_Response[0].card_exp_dt = string.IsNullOrEmpty(ProcessResp.CardExpirationDate) ? null : ProcessResp.CardExpirationDate;
                m_Response[0].card_no = m_Request[0].card_no;
                m_Response[0].card_type = DBServer.CardNameFromPayLinqCardCode(ProcessResp.CardType.Replace("RENVOLIA", "PTREEGC"));
                m_Response[0].g_card_balance = string.IsNullOrEmpty(ProcessResp.CardBalance) ? null : ProcessResp.CardBalance;
                m_Response[0].HostCardType = string.IsNullOrEmpty(ProcessResp.HostCardType) ? null : ProcessResp.HostCardType;
                m_Response[0].invoice_no = string.IsNullOrEmpty(ProcessResp.InvoiceNo) ? null : ProcessResp.InvoiceNo;
                m_Response[0].processed_amt = string.IsNullOrEmpty(ProcessResp.ApprovedAmount) ? null : ProcessResp.ApprovedAmount;
                m_Response[0].provider_trans_id = string.IsNullOrEmpty(ProcessResp.AuthCode) ? null : ProcessResp.AuthCode;
                m_Response[0].trans_date = string.IsNullOrEmpty(ProcessResp.TransDate) ? null : ProcessResp.TransDate;
                m_Response[0].trans_time = string.IsNullOrEmpty(ProcessResp.TransTime) ? null : ProcessResp.TransTime;
                m_Response[0].recpt_customer = string.IsNullOrEmpty(ProcessResp.TerminalReceipt) ? null : ProcessResp.TerminalReceipt;
                m_Response[0].recpt_merchant = string.IsNullOrEmpty(ProcessResp.TerminalReceipt) ? null : ProcessResp.TerminalReceipt;


                // Depending on service type and action type, the response is marked acked = 1 at
                // once instead of waiting for a later commit.
                if (GlobalParams.ImmediateCommit(ServiceType, m_Request[0].action_type))
                {
                    m_Response[0].acked = 1; //do immediate commit
                }

                //create the receipts
                if (m_Response[0].resp_code == Convert.ToString((int)GlobalConstant.m_ResponseCode.Successful))
                {
                    if (GlobalParams.CreateReceipt(m_Request[0].request_type, m_Request[0].action_type))
                    {
                        if (m_Request[0].card_no.StartsWith("29"))
                        {
                            // For VIP cards the balance is queried again after the transaction, so
                            // the receipt shows the balance that follows it. A failed query gives
                            // 0, and Convert.ToInt32 rounds the value to a whole number of cents.
                            double newNonPreTaxBalance = this.GetGiftCardBalance(platform, m_Request[0].card_no);
                            // If the processor returned no receipt, construct the receipt text manually:
                            if (string.IsNullOrWhiteSpace(m_Response[0].recpt_customer) && string.IsNullOrWhiteSpace( m_Response[0].recpt_merchant ))
                                
                                    this.BuildApprovedReceipt(ServiceType, iVipOriginalAmount, Convert.ToInt32(newNonPreTaxBalance));
                            else
                            {
                                //copy to the lacking receipt
                                if (!string.IsNullOrWhiteSpace(m_Response[0].recpt_customer) && string.IsNullOrWhiteSpace(m_Response[0].recpt_merchant))
                                    m_Response[0].recpt_merchant = m_Response[0].recpt_customer;
                                else
                                    if (string.IsNullOrWhiteSpace(m_Response[0].recpt_customer) && !string.IsNullOrWhiteSpace(m_Response[0].recpt_merchant))
                                        m_Response[0].recpt_customer = m_Response[0].recpt_merchant;
                            }


                        }
                        else
                            if (string.IsNullOrWhiteSpace(m_Response[0].recpt_customer) && string.IsNullOrWhiteSpace(m_Response[0].recpt_merchant))
                                this.BuildApprovedReceipt(ServiceType);
                            else
                            {
                                //copy to the lacking receipt
                                if (!string.IsNullOrWhiteSpace(m_Response[0].recpt_customer) && string.IsNullOrWhiteSpace(m_Response[0].recpt_merchant))
                                    m_Response[0].recpt_merchant = m_Response[0].recpt_customer;
                                else
                                    if (string.IsNullOrWhiteSpace(m_Response[0].recpt_customer) && !string.IsNullOrWhiteSpace(m_Response[0].recpt_merchant))
                                        m_Response[0].recpt_customer = m_Response[0].recpt_merchant;
                            }
                        // Removes blank lines at the start and end of each copy. For example,
                        // "\r\n\r\nSALE\r\nTotal\r\n\r\n" splits into ["", "", "SALE", "Total",
                        // "", ""] and is rejoined as "SALE\r\nTotal". Inner blank lines are kept.
                        if (GlobalParams.TrimReceiptHeaderFooterBlankLines)
                        {
                            // trim blank header lines
                            if (m_Response[0].recpt_merchant != null)
                            {
                                List<string> lines = m_Response[0].recpt_merchant.Split(new string[] { "\r\n" }, StringSplitOptions.None).ToList();
                                while (lines.Count > 0 && string.IsNullOrWhiteSpace(lines[0]))
                                {
                                    lines.RemoveAt(0);
                                }
                                while (lines.Count > 0 && string.IsNullOrWhiteSpace(lines[lines.Count - 1]))
                                {
                                    lines.RemoveAt(lines.Count - 1);
                                }
                                m_Response[0].recpt_merchant = string.Join("\r\n", lines);
                            }
                            if (m_Response[0].recpt_customer != null)
                            {
                                List<string> lines = m_Response[0].recpt_customer.Split(new string[] { "\r\n" }, StringSplitOptions.None).ToList();
                                while (lines.Count > 0 && string.IsNullOrWhiteSpace(lines[0]))
                                {
                                    lines.RemoveAt(0);
                                }
                                while (lines.Count > 0 && string.IsNullOrWhiteSpace(lines[lines.Count - 1]))
                                {
                                    lines.RemoveAt(lines.Count - 1);
                                }
                                m_Response[0].recpt_customer = string.Join("\r\n", lines);
                            }
                        }
                    }

                }
            }
            finally
            {

                // A void's transaction is still open here. It commits the acked change made in
                // VoidCardTransaction only when resp_code is Successful, and otherwise rolls it
                // back. A void whose original was already acked or voided also returns Successful,
                // so that path commits without having changed anything.
                if (VoidTransaction != null)
                {
                    // in case of void: commit only when the processor approved it
                    if (m_Response[0].resp_code == Convert.ToString((int)GlobalConstant.m_ResponseCode.Successful))
                    {
                        VoidTransaction.Commit();
                    }
                    else
                    {
                        VoidTransaction.Rollback();
                    }

                    VoidTransaction.Dispose();
                }

                if (oCnnDB != null)
                {
                    oCnnDB.Close();
                    oCnnDB.Dispose();
                }
            }
        }


        /// <summary>
        /// Returns false, with resp_code set, when the void cannot go ahead: original not found,
        /// already acked, voided or at status 6, null processed amount, or amounts that differ. On
        /// true, it has set the original response row to Complete inside oVoidTran and rewritten
        /// the request row to point at the original. Committing or rolling back is left to the
        /// caller.
        /// </summary>
        private bool VoidCardTransaction(SqlConnection oCnnDB, out int Amt, out SqlTransaction oVoidTran, out String OrigProviderCode)
        {
            dtsRequestRespone.tblResponseDataTable dtTransaction = null;
            dtsRequestResponeTableAdapters.tblResponseTableAdapter TransTA = null;

            dtsRequestRespone.tblRequestDataTable dtReq = null;
            dtsRequestResponeTableAdapters.tblRequestTableAdapter ReqTA = null;

            try
            {
                Amt = 0;
                OrigProviderCode = null;

                //Check Acked status
                TransTA = new dtsRequestResponeTableAdapters.tblResponseTableAdapter();
                // The transaction is assigned before any check, so the caller's finally block
                // always sees it, even when this method returns false.
                oVoidTran = oCnnDB.BeginTransaction();
                TransTA.Connection = oCnnDB;
                TransTA.Transaction = oVoidTran;
                dtTransaction = TransTA.GetTransByPayLID(m_Request[0].trans_id_to_void);

                if (dtTransaction.Count == 0)
                {
                    m_Response[0].resp_code = Convert.ToString((int)GlobalConstant.m_ResponseCode.Failed_Invalid_Transaction_ID);
                    return false;
                }
                if (dtTransaction[0].acked == ((int)GlobalConstant.m_TransAckStatus.Acked) ||
                    dtTransaction[0].acked == ((int)GlobalConstant.m_TransAckStatus.Voided)
                    || dtTransaction[0].acked == 6)
                {
                    m_Response[0].resp_code = Convert.ToString((int)GlobalConstant.m_ResponseCode.Successful);
                    return false;
                }

                //Check processed amount
                if (dtTransaction[0].Isprocessed_amtNull())
                {
                    m_Response[0].resp_code = Convert.ToString((int)GlobalConstant.m_ResponseCode.Failed_NULL_Processed_Amount);
                    return false;
                }

                //Check request amount and processed amount
                if (Math.Abs(m_Request[0].amount) != (int)decimal.Parse(dtTransaction[0].processed_amt))
                {
                    m_Response[0].resp_code = Convert.ToString((int)GlobalConstant.m_ResponseCode.Failed_Amount_Not_Match);
                    return false;
                }

                //Get orginal Provider
                ReqTA = new dtsRequestResponeTableAdapters.tblRequestTableAdapter();
                ReqTA.Connection = oCnnDB;
                ReqTA.Transaction = oVoidTran;
                dtReq = ReqTA.GetDataByTransID(m_Request[0].trans_id_to_void);

                if (dtReq.Count == 0)
                {
                    m_Response[0].resp_code = Convert.ToString((int)GlobalConstant.m_ResponseCode.Failed_Invalid_Transaction_ID);
                    return false;
                }
                //Pass back amount to check in void
                Amt = (int)decimal.Parse(dtTransaction[0].processed_amt);

                //Pass back card number to check dulicate for void trans
                m_Request[0].card_no = dtTransaction[0].card_no;

                //Pass back original peovider to lauch processor in void
                m_Request[0].provider = dtReq[0].provider;

                //Pass back Location
                m_Request[0].location = dtTransaction[0].location;

                //Pass back Register
                m_Request[0].register = dtTransaction[0].register;

                //Update the original Provider_trans_id
                m_Request[0].trans_id_to_void = dtTransaction[0].provider_trans_id;
                OrigProviderCode = m_Request[0].provider;

                //Update the current status of the original trans for void
                dtTransaction[0].acked = ((int)GlobalConstant.m_TransAckStatus.Complete);
                // This update happens inside oVoidTran, so it only lasts if the caller commits
                // after the processor approves.
                TransTA.Update(dtTransaction);

            }
            finally
            {
                if (dtTransaction != null)
                    dtTransaction.Dispose();
                if (TransTA != null)
                    TransTA.Dispose();
            }

            return true;
        }


        /// <summary>
        /// Writes the same or masked text into both recpt_customer and recpt_merchant. Any
        /// exception is logged and swallowed, which can leave the receipts empty. The caller passes
        /// ServiceType as CardType, which selects the receipt-text row together with the configured
        /// language.
        /// </summary>
        internal void BuildApprovedReceipt(string CardType, int vipOriginalAmount = 0, int newBalance = 0)
        {
            SqlConnection oCnnDB = null;
            dtsOtherSettings.tblReceiptTextDataTable dtReceptText = new dtsOtherSettings.tblReceiptTextDataTable();
            tblReceiptTextTableAdapter taReceptText = new tblReceiptTextTableAdapter();

            Tools oTools = new Tools();

            try
            {
                oCnnDB = DBServer.DBCnn;
                oCnnDB.Open();

                //get receipt text from DB
                taReceptText.Connection = oCnnDB;
                taReceptText.Fill(dtReceptText, CardType, GlobalParams.PAYLSetup.LangCode);

                // When no text is stored for this type and language, a default row with English
                // labels is added in memory so that dtReceptText[0] below always exists.
                if (dtReceptText.Count == 0)
                {
                    dtReceptText.AddtblReceiptTextRow(CardType, "ENG", "Gift/Loyalty", "Loc#", "Reg#", "Term#", "Card#", "Provider Trn#", "Amount:",
                        "Balance:", "Link#", "Customer Copy", "NUL", "PURCHASE", "REFUND", "VOID", null, null, null, null, null, null, null, null, null
                        , null, null, null, null, null, null, null, null, null, null, null, null, null, null, null, null, null, null,
                        null, null, null, null, null, null, null, null, null, null, null, null, null, null, null, null, "TRANSACTION RECORD", "TTQ", "CTQ", null, null, "DEMO MODE", "SEQ:", "", "", "ORIGINAL SALE", "Ref:", "CREDIT CARD", "DEBIT CARD", "Tip:",
                        "Redeemed", "Balance", "Earned", "Pre-tax Sale", "VIP REWARDS SUMMARY", "CASH", "Batch:", "Declined", "CVD Resp ", "TC:", "TCD:", "", "", "", "Donation:", "Bank Resp:");
                }



                //create merchant receipt
                string rectCopy = "";
                // VIP requests (type 25) get only a rewards summary. Action 80 shows pre-tax sale,
                // earned and balance; 81 shows the earned amount as negative and the balance. For
                // other actions both copies become empty. For example, vipOriginalAmount 1250,
                // amount 125 and newBalance 4000 print 12.50, 1.25 and 40.00, with labels padded
                // to 20 characters.
                if (m_Request[0].request_type == "25")
                {

                    string strTmp = string.Empty;
                    
                    if (m_Request[0].action_type == "80")
                    {
                        strTmp = string.Format("\r\n{0}\r\n", dtReceptText[0].vipRewardsTitle) +
                                            string.Format("{0}:", dtReceptText[0].vipPretaxSale).PadRight(20) + (Convert.ToDouble(vipOriginalAmount) / 100.00).ToString("F2") + "\r\n" +
                                            string.Format("{0}:", dtReceptText[0].vipRewardEarned).PadRight(20) + (Convert.ToDouble(m_Request[0].amount) / 100.00).ToString("F2") + "\r\n" +
                                            string.Format("{0}:", dtReceptText[0].vipBalance).PadRight(20) + ((Convert.ToDecimal(newBalance) / 100.00M).ToString("F2")) + "\r\n";
                    }
                    else
                        if (m_Request[0].action_type == "81")
                        {
                            strTmp = string.Format("\r\n{0}\r\n", dtReceptText[0].vipRewardsTitle) +
                                         string.Format("{0}:", dtReceptText[0].vipRewardEarned).PadRight(20) + "-" + (Convert.ToDouble(m_Request[0].amount) / 100.00).ToString("F2") + "\r\n" +
                                         string.Format("{0}:", dtReceptText[0].vipBalance).PadRight(20) + ((Convert.ToDecimal(newBalance) / 100.00M).ToString("F2")) + "\r\n";

                        }

                    m_Response[0].recpt_customer = strTmp;
                    m_Response[0].recpt_merchant = strTmp;
                }
                else
                {
                    //purchase/refund/void
                    switch (m_Request[0].action_type)
                    {

                        case "10":
                        case "12":
                        case "11":
                            rectCopy += oTools.FormatString(38, dtReceptText[0].refund, 1) + "\r\n";
                            break;
                        case "30":
                            rectCopy += oTools.FormatString(38, dtReceptText[0].void_text, 1) + "\r\n";
                            break;
                        default:
                            rectCopy += oTools.FormatString(38, dtReceptText[0].sale, 1) + "\r\n";
                            break;
                    }




                    rectCopy += oTools.FormatString(38, m_Response[0].card_type, 1) + "\r\n";

                    if (m_Request[0].action_type == "00")
                    {
                        rectCopy += oTools.FormatString(38, dtReceptText[0].merc + " " + dtReceptText[0].sale, 1) + "\r\n";
                    }
                    else
                        if (m_Request[0].action_type == "10")
                        {
                            rectCopy += oTools.FormatString(38, dtReceptText[0].merc + " " + dtReceptText[0].refund, 1) + "\r\n";
                        }
                        else
                            if (m_Request[0].action_type == "30")
                            {
                                rectCopy += oTools.FormatString(38, dtReceptText[0].merc + " " + dtReceptText[0].void_text, 1) + "\r\n";
                            }

                    string cardNo = m_Response[0].card_no;
                    string strTrimedCardNo = "";
                    string strFmtCardNo = "";
                    // Numbers longer than 12 characters that begin with 6 digits and end with 4
                    // are masked in two forms. For a 16-digit card, the customer form is 12
                    // characters (8 spaces and the last 4). The merchant form is the first 6, then
                    // 6 spaces, then the last 4.
                    if (cardNo.Length > 12 && cardNo.Substring(0, 6).All(c => char.IsDigit(c)) && cardNo.Substring(cardNo.Length - 4).All(c => char.IsDigit(c)))
                    {
                        strTrimedCardNo = string.Format("{0}", cardNo.Substring(cardNo.Length - 4).PadLeft(cardNo.Length - 4));
                        strFmtCardNo = string.Format("{0}{1}{2}", cardNo.Substring(0, 6), (string.Empty).PadLeft(cardNo.Length - 10), cardNo.Substring(cardNo.Length - 4));
                    }
                    else if (string.IsNullOrWhiteSpace(m_Response[0].card_no))
                    {
                        cardNo = "****";
                        strTrimedCardNo = cardNo;
                        strFmtCardNo = cardNo;
                    }

                    rectCopy += oTools.FormatString(38, dtReceptText[0].card_no + " " + cardNo, 1) + "\r\n";
                    // processed_amt and g_card_balance are stored in cents. They are divided by
                    // 100 and printed in the current culture's currency format.
                    if (!m_Response[0].Isprocessed_amtNull())
                        rectCopy += oTools.FormatString(38, dtReceptText[0].total + " " + (decimal.Parse(m_Response[0].processed_amt) / 100).ToString("c"), 1) + "\r\n";
                    if (!m_Response[0].Isg_card_balanceNull())
                        rectCopy += oTools.FormatString(38, dtReceptText[0].inv_no + " " + (decimal.Parse(m_Response[0].g_card_balance) / 100).ToString("c"), 1) + "\r\n";
                    rectCopy += oTools.FormatString(38, dtReceptText[0].auth + " " + m_Response[0].provider_trans_id, 1) + "\r\n";
                    rectCopy += oTools.FormatString(38, dtReceptText[0].payl_no + " " + m_Response[0].payl_trans_id, 1) + "\r\n";
                    if (!m_Response[0].Istrans_dateNull() && !m_Response[0].Istrans_timeNull())
                        rectCopy += oTools.FormatString(19, m_Response[0].trans_date, 1) + oTools.FormatString(19, m_Response[0].trans_time, 1) + "\r\n";
                    // For cards starting with "29", sales (00) and refunds (10) get a VIP summary
                    // with the request amount and newBalance. Since the caller passes no balance
                    // here, newBalance is 0 on this path.
                    if (m_Request[0].card_no.StartsWith("29"))
                    {
                        string strTmp = string.Empty;
                        if (m_Request[0].action_type == "10")
                        {
                            strTmp = string.Format("\r\n\r\n{0}\r\n", dtReceptText[0].vipRewardsTitle) +
                                            string.Format("{0}:", dtReceptText[0].vipRedeemed).PadRight(20) + (Convert.ToDouble(m_Request[0].amount) / 100.00).ToString("F2") + "\r\n" +
                                            string.Format("{0}:", dtReceptText[0].vipBalance).PadRight(20) + ((Convert.ToDouble(newBalance) / 100.00).ToString("F2")) + "\r\n";
                        }
                        else
                            if (m_Request[0].action_type == "00")
                            {
                                strTmp = string.Format("\r\n\r\n{0}\r\n", dtReceptText[0].vipRewardsTitle) +
                                            string.Format("{0}:", dtReceptText[0].refund).PadRight(20) + (Convert.ToDouble(m_Request[0].amount) / 100.00).ToString("F2") + "\r\n" +
                                            string.Format("{0}:", dtReceptText[0].vipBalance).PadRight(20) + ((Convert.ToDouble(newBalance) / 100.00).ToString("F2")) + "\r\n";

                            }

                        rectCopy += strTmp;
                    }


                    // The full card number in the built text is replaced with the customer mask in
                    // one copy and the merchant mask in the other.
                    m_Response[0].recpt_customer = rectCopy.Replace(cardNo, strTrimedCardNo);
                    m_Response[0].recpt_merchant = rectCopy.Replace(cardNo, strFmtCardNo);

                }

            }
            catch (Exception e)
            {
                Logger.WriteLog(e);
            }
            finally
            {
                if (oCnnDB != null)
                {
                    if (oCnnDB.State == System.Data.ConnectionState.Open)
                        oCnnDB.Close();
                    oCnnDB.Dispose();
                }

                taReceptText.Dispose();
                dtReceptText.Dispose();
            }


        }
        #endregion

        #region private members
        /// <summary>
        /// Kills every running process whose name matches the executable file name of the given
        /// platform. Errors from listing or killing processes are ignored.
        /// </summary>
        private void CloseProcesser(RenvoliaPlatform PlatformToClose)
        {
            foreach (KeyValuePair<string, RenvoliaPlatform> Platform in GlobalParams.Platforms)
            {
                try
                {
                    Logger.WriteDebugLog("shutting down external processor " + Platform.Key);

                    if (Platform.Key == PlatformToClose.ID)
                    {
                        Process[] localByName = Process.GetProcessesByName(Path.GetFileNameWithoutExtension(Platform.Value.FileName));
                        if (localByName.Length > 0)
                        {
                            foreach (Process p in localByName)
                            {
                                try
                                {
                                    p.Kill();
                                }
                                catch
                                {
                                }
                            }
                        }
                    }
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// Sends an action "20" request for the card to the platform's processor on this machine
        /// and reads VIPRewardPercentage from the reply. It returns 0 when the reply is not
        /// Successful or any exception occurs, and ProcessMsgRequest rejects that value.
        /// </summary>
        private int GetVIPRewardPercentage(RenvoliaPlatform objPlatform, string cardNumber)
        {
            int vipRewardPercentage = 0;

            try
            {
                //build processor request
                ZenbeVia.ProcessorRequestParam ProcessReq = new ZenbeVia.ProcessorRequestParam();
                ProcessReq.Action = "20";
                ProcessReq.AccountNumber = cardNumber;
                ProcessReq.ClientRegisterID = objPlatform.GCClientID;
                ProcessReq.VoidTransID = m_Request[0].trans_id_to_void;
                ProcessReq.MessageIdentifier = m_Request[0].payl_trans_id;
                ProcessReq.ClientUID = objPlatform.GCHostUser;
                ProcessReq.ClientPwd = objPlatform.GCHostPassword;
                ProcessReq.TransTO = GlobalParams.ProviderTransTimeOut(GlobalParams.PAYLSetup.GiftLoyaltyTransTimeOut).ToString();
                ProcessReq.Cashier = m_Request[0].cashier;
                ProcessReq.CurrencyCode = GlobalParams.PAYLSetup.CurrencyCode;
                ProcessReq.LocID = GlobalParams.PAYLSetup.Loc;
                ProcessReq.RegID = m_Request[0].register;
                ProcessReq.POSTransNo = m_Request[0].trans_no.ToString();

                ProcessCom = new ProcessorComm();
                ProcessCom.HostIP = Environment.MachineName;
                ProcessCom.HostPort = objPlatform.PlatformPort;
                ProcessCom.SendRequest2(ProcessReq.SerializeRequest(), GlobalParams.ProviderTransTimeOut(GlobalParams.PAYLSetup.GiftLoyaltyTransTimeOut));
                ZenbeVia.ProcessorResponseParam ProcessResp = new ZenbeVia.ProcessorResponseParam();
                ProcessResp.DeSerializeXMLResponse(ProcessCom.TransResponse);
                if (!string.IsNullOrEmpty(ProcessResp.ResponseCode) && ProcessResp.ResponseCode == Convert.ToString((int)GlobalConstant.m_ResponseCode.Successful))
                {
                    vipRewardPercentage = ProcessResp.VIPRewardPercentage;
                }
            }
            catch (Exception)
            {
            }

            return vipRewardPercentage;
        }

        /// <summary>
        /// Sends the same kind of action "20" request as the percentage query and parses
        /// CardBalance, which callers treat as cents. An unsuccessful reply, a value that will not
        /// parse, or any exception all give 0.
        /// </summary>
        private double GetGiftCardBalance(RenvoliaPlatform objPlatform, string giftCardNumber)
        {
            double gcBalance = 0;

            try
            {
                //build processor request
                ZenbeVia.ProcessorRequestParam ProcessReq = new ZenbeVia.ProcessorRequestParam();
                ProcessReq.Action = "20";
                ProcessReq.AccountNumber = giftCardNumber;
                ProcessReq.ClientRegisterID = objPlatform.GCClientID;
                ProcessReq.VoidTransID = m_Request[0].trans_id_to_void;
                ProcessReq.MessageIdentifier = m_Request[0].payl_trans_id;
                ProcessReq.ClientUID = objPlatform.GCHostUser;
                ProcessReq.ClientPwd = objPlatform.GCHostPassword;
                ProcessReq.TransTO = GlobalParams.ProviderTransTimeOut(GlobalParams.PAYLSetup.GiftLoyaltyTransTimeOut).ToString();
                ProcessReq.Cashier = m_Request[0].cashier;
                ProcessReq.CurrencyCode = GlobalParams.PAYLSetup.CurrencyCode;
                ProcessReq.LocID = GlobalParams.PAYLSetup.Loc;
                ProcessReq.RegID = m_Request[0].register;
                ProcessReq.POSTransNo = m_Request[0].trans_no.ToString();

                ProcessCom = new ProcessorComm();
                ProcessCom.HostIP = Environment.MachineName;
                ProcessCom.HostPort = objPlatform.PlatformPort;
                ProcessCom.SendRequest2(ProcessReq.SerializeRequest(), GlobalParams.ProviderTransTimeOut(GlobalParams.PAYLSetup.GiftLoyaltyTransTimeOut));
                ZenbeVia.ProcessorResponseParam ProcessResp = new ZenbeVia.ProcessorResponseParam();
                ProcessResp.DeSerializeXMLResponse(ProcessCom.TransResponse);
                if (!string.IsNullOrEmpty(ProcessResp.ResponseCode) && ProcessResp.ResponseCode == Convert.ToString((int)GlobalConstant.m_ResponseCode.Successful))
                {
                    Double.TryParse(ProcessResp.CardBalance, out gcBalance);
                }
            }
            catch (Exception)
            {
            }

            return gcBalance;
        }
        /// <summary>
        /// Returns the stored host card type of the first response with this provider transaction
        /// id. No row or a database null gives an empty string.
        /// </summary>
        private string GetOriginalCardType(string providerTransId)
        {
            object oRet = LookUpParameterizedValue("SELECT [hostcardtype] FROM [tblResponse] WHERE [provider_trans_id]=@provider_trans_id",
                TextParameter("@provider_trans_id", providerTransId));
            if (oRet is String)
            {
                return (string)oRet;
            }
            else
                return String.Empty;
        }

        /// <summary>
        /// Convert.ToString turns a null value into an empty string, so parameters built here are
        /// never sent as database nulls.
        /// </summary>
        private static SqlParameter TextParameter(string name, object value)
        {
            return new SqlParameter(name, Convert.ToString(value));
        }

        /// <summary>
        /// Each call opens and disposes its own connection. ExecuteScalar returns the first column
        /// of the first row, or null when there are no rows.
        /// </summary>
        private static object LookUpParameterizedValue(string cmdText, params SqlParameter[] parameters)
        {
            using (SqlConnection oCnn = DBServer.DBCnn)
            using (SqlCommand oCmd = new SqlCommand(cmdText, oCnn))
            {
                oCmd.Parameters.AddRange(parameters);
                oCnn.Open();
                return oCmd.ExecuteScalar();
            }
        }
        
        /// <summary>
        /// With a terminal number on the request, the terminal is looked up by id. Otherwise it is
        /// found by location and register, and its id is written back into the request. Only
        /// ClientNotAuthorizedException is turned into a failure response and false; other
        /// exceptions reach the caller.
        /// </summary>
        protected virtual bool GetTerminalInfo(ref CRDBParam objCrDBSetup)
        {
            ClientSettings objCltSettings = new ClientSettings();

            try
            {
                if (!String.IsNullOrEmpty(m_Request[0].terminal_no))  //////// For 5.19 or greater support for terminal number pass through by the POS
                {
                    objCrDBSetup = objCltSettings.GetTerminalSettingByID(m_Request[0].terminal_no);
                }
                else  ////////// For backward compatibility prior to 5.19 
                {
                    objCrDBSetup = objCltSettings.GetTerminalSettingByLocationRegister(m_Request[0].location, m_Request[0].register);
                    m_Request[0].terminal_no = objCrDBSetup.TerminalID;
                }

            }
            catch (ClientSettings.ClientNotAuthorizedException ex)
            {
                m_Response[0].resp_code = (int)GlobalConstant.m_ResponseCode.Failed_Client_Not_Authorized + "";
                m_Response[0].resp_msg = ex.Message;
                return false;
            }
            return true;
        }
        #endregion
    }


}
