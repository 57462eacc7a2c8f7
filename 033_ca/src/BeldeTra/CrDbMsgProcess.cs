/*
 * Turns the first row of a request table into a serialized processor request string. The values
 * come from that row, from the terminal settings, and from runtime and global configuration.
 * GetTerminalInfo resolves the terminal settings that CompileRequestString takes as a parameter,
 * and it records an authorization failure in the response table. Both tables are supplied at
 * construction, and only row 0 of each is ever read or written. RaiseMsgEvent forwards subsystem
 * events to subscribers, marshalling them through EventSyncInvoke when that is set.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;

using ZenbeVia;
using ca.renvolia.SynoRex;
using BeldeTra;
using PayLComm;

namespace BeldeTra
{
    internal partial class CrDbMsgProcess : IProcessorTrans
    {
        /// <summary>
        /// Replaced with a new object on every CompileRequestString call, so it holds the most
        /// recently compiled request.
        /// </summary>
        public ProcessorRequestParamCrDB Request { get; set; }
        public ProcessorResponseParam ProcessorResponse { get; set; }
        public ProcessorComm ProcessCom { get; set; }
        public TCPClientReq RemoteClient { get; set; }
        public event EventHandler<SubSystemComEvengArg> SubSystemMsgProcessingEvent;
        public ISynchronizeInvoke EventSyncInvoke { get; set; }
        /// <summary>
        /// Both values are copied unchanged into the request near the end of CompileRequestString.
        /// </summary>
        public bool AllowSplit = true;
        public int SplitNumber = 0;

        /// <summary>
        /// Every access in this class uses index 0, so an empty table throws instead of being
        /// skipped.
        /// </summary>
        private dtsRequestRespone.tblRequestDataTable m_Request = null;
        private dtsRequestRespone.tblResponseDataTable m_Response = null;
        private List<ProcessorFailedResponseParam> m_FailedResponses = null;

        public CrDbMsgProcess(dtsRequestRespone.tblRequestDataTable dtRequest,
                            dtsRequestRespone.tblResponseDataTable dtResponse)
        {
            m_Request = dtRequest;
            m_Response = dtResponse;
        }

        /// <summary>
        /// With EventSyncInvoke set, ISynchronizeInvoke.Invoke runs the handlers on that object's
        /// thread and blocks until they finish; otherwise handlers run on the caller's thread.
        /// Nothing happens when there are no subscribers.
        /// </summary>
        private void RaiseMsgEvent(SubSystemComEvengArg e)
        {
            if (SubSystemMsgProcessingEvent != null)
            {
                if (EventSyncInvoke == null)
                    SubSystemMsgProcessingEvent(this, e);
                else
                    EventSyncInvoke.Invoke(SubSystemMsgProcessingEvent, new object[] { this, e });
            }
        }

        protected dtsRequestRespone.tblRequestDataTable RequestData
        {
            get { return m_Request; }
        }

        protected dtsRequestRespone.tblResponseDataTable ResponseData
        {
            get { return m_Response; }
        }

        /// <summary>
        /// Looks the terminal up by terminal_no when that is present, otherwise by location and
        /// register. A ClientNotAuthorizedException sets response code "25" and the exception
        /// message on response row 0, then returns false; any other exception propagates to the
        /// caller.
        /// </summary>
        protected virtual bool GetTerminalInfo(ref ClientSettings.CRDBParam objCrDBSetup)
        {
            ClientSettings objClientSettings = new ClientSettings();

            try
            {
                if (!String.IsNullOrEmpty(m_Request[0].terminal_no))
                {
                    objCrDBSetup = objClientSettings.GetTerminalSettingByID(m_Request[0].terminal_no);
                }
                else
                {
                    objCrDBSetup = objClientSettings.GetTerminalSettingByLocationRegister(m_Request[0].location, m_Request[0].register);
                    // Writing the resolved ID back into the request row makes it visible later,
                    // for example as GprsID when the request is compiled.
                    m_Request[0].terminal_no = objCrDBSetup.TerminalID;
                }
            }
            catch (ClientSettings.ClientNotAuthorizedException ex)
            {
                m_Response[0].resp_code = "25";
                m_Response[0].resp_msg = ex.Message;

                return false;
            }

            return true;
        }

       /// <summary>
       /// Passes an empty auth code, which the IsNullOrWhiteSpace check in the full overload treats
       /// as absent.
       /// </summary>
       protected virtual string CompileRequestString(RenvoliaPlatform objPlatform, ClientSettings.CRDBParam objCrDBSetup, dtsRequestRespone.tblResponseDataTable dtTransVoidInfo, int TransTimeOut)
        {
            return this.CompileRequestString(objPlatform, objCrDBSetup, dtTransVoidInfo, TransTimeOut, string.Empty);
        }

        /// <summary>
        /// Fills a new request in stages: runtime mode and tip, then identity tokens, then
        /// action-specific amount and original-transaction fields, then common identifiers, EBT
        /// flags, terminal keys and the connection target. It returns the serialized form.
        /// </summary>
        protected virtual string CompileRequestString(RenvoliaPlatform objPlatform, ClientSettings.CRDBParam objCrDBSetup, dtsRequestRespone.tblResponseDataTable dtTransVoidInfo, int TransTimeOut, string originalAuthCode)
        {
            Request = new ProcessorRequestParamCrDB();

            Request.IsOnline = !PAYLinqSvc.m_RuntimeConfiguration.IsOffline;
            Request.UseManualCardEntry = PAYLinqSvc.m_RuntimeConfiguration.ForceManualCardEntry;
            // The offline authorization number is copied only when the runtime configuration
            // reports offline mode.
            if (!Request.IsOnline)
            {
                Request.OfflineAuthorizationNumber = PAYLinqSvc.m_RuntimeConfiguration.OfflineAuthorizationNumber;
            }
            // The configured tip is consumed once. It is sent only for action "00" and only when
            // positive, then reset to 0 so the next request does not reuse it.
            if (m_Request[0].action_type == "00" && PAYLinqSvc.m_RuntimeConfiguration.TipAmount > 0)
            {
                Request.TipAmount = PAYLinqSvc.m_RuntimeConfiguration.TipAmount.ToString();
                PAYLinqSvc.m_RuntimeConfiguration.TipAmount = 0;
            }

            Request.TerminalId = objCrDBSetup.TerminalID;
            Request.PathwayId = objCrDBSetup.PathwayId;
            Request.Token = m_Request[0].token;
            Request.IDB_KEY = m_Request[0].IDB_KEY;
            Request.IDB_MID = m_Request[0].IDB_MID;
            Request.TablePayTransactionToken = m_Request[0].tablePayTransactionToken;
            Request.IsTablePayTransaction = m_Request[0].isTablePayTransaction;

            // For "10", "30" and "32", the original transaction's amount and references come from
            // dtTransVoidInfo when it is supplied. For "10" the block below then replaces amount,
            // register and charge type with the current request's values, so only the reference
            // fields survive.
            if (m_Request[0].action_type == "10" || m_Request[0].action_type == "30" || m_Request[0].action_type == "32")
            {

                if (dtTransVoidInfo != null)
                {
                    Request.Amount = dtTransVoidInfo[0].processed_amt.ToString();
                    Request.VoidOrigTransType = dtTransVoidInfo[0].action_type;
                    Request.VoidOrigAthCode = dtTransVoidInfo[0].provider_trans_id;
                    Request.VoidOrigInvoiceNo = dtTransVoidInfo[0].invoice_no;
                    if (!dtTransVoidInfo[0].IssequenceNumberNull())
                    {
                        Request.VoidOrigSeqNumber = dtTransVoidInfo[0].sequenceNumber;
                    }
                    if (!dtTransVoidInfo[0].IstransactionReferenceNumberNull())
                    {
                        Request.VoidOrigTrxRefNumber = dtTransVoidInfo[0].transactionReferenceNumber;
                    }
                    if (!dtTransVoidInfo[0].IstraceNull())
                    {
                        Request.VoidOrigTraceNumber = dtTransVoidInfo[0].trace;
                    }
                    Request.CustomValue.RegisterID = dtTransVoidInfo[0].register;
                    // IndexOf is case-sensitive here, so "VISA DEBIT" gives "D", while "debit" or
                    // an empty card type gives "C".
                    if (!string.IsNullOrEmpty(dtTransVoidInfo[0].card_type) && dtTransVoidInfo[0].card_type.IndexOf("DEBIT") >= 0)
                        Request.CustomValue.ChargeType = "D";
                    else
                        Request.CustomValue.ChargeType = "C";
                }
                if (m_Request[0].action_type == "10")
                {
                    Request.Amount = m_Request[0].amount.ToString();
                    Request.CustomValue.RegisterID = m_Request[0].register;
                    Request.CustomValue.ChargeType = m_Request[0].charge_type;
                }
            }
            else if (m_Request[0].action_type == "05")
            {
                // Action "05" takes its amount and references from the original transaction row,
                // but takes the tip from the current request.
                Request.Amount = dtTransVoidInfo[0].processed_amt.ToString();
                Request.VoidOrigTransType = dtTransVoidInfo[0].action_type;
                Request.VoidOrigAthCode = dtTransVoidInfo[0].provider_trans_id;
                Request.VoidOrigInvoiceNo = dtTransVoidInfo[0].invoice_no;
                if (!dtTransVoidInfo[0].IstransactionReferenceNumberNull())
                {
                    Request.VoidOrigTrxRefNumber = dtTransVoidInfo[0].transactionReferenceNumber;
                }
                // When the original request_type was "30", its terminal_no stands in as the
                // register ID.
                if (dtTransVoidInfo[0].request_type == "30")
                {
                    Request.CustomValue.RegisterID = dtTransVoidInfo[0].terminal_no;
                }
                else
                {
                    Request.CustomValue.RegisterID = dtTransVoidInfo[0].register;
                }
                Request.OrigLast4 = dtTransVoidInfo[0].card_no;
                Request.OrigInvNum = dtTransVoidInfo[0].invoice_no;
                Request.TipAmount = m_Request[0].tip_amt;               
            }
            else if (m_Request[0].action_type == "18")
            {
                // Only the original invoice number is set for "18"; Amount, register and charge
                // type are left unset.
                Request.OrigInvNum = m_Request[0].original_trans_id;
            }
            else
            {
                Request.Amount = m_Request[0].amount.ToString();
                // Tax amount is sent only when the TipOnPretax setting is on.
                if (GlobalParams.PAYLSetup.TipOnPretax)
                {
                    Request.TaxAmount = m_Request[0].TaxAmount;
                }
                Request.CustomValue.RegisterID = m_Request[0].register;
                Request.CustomValue.ChargeType = m_Request[0].charge_type;
            }

            // A non-blank auth code from the caller overrides any VoidOrigAthCode copied from
            // dtTransVoidInfo, but only for action "10".
            if (m_Request[0].action_type == "10" && !string.IsNullOrWhiteSpace(originalAuthCode))
            {
                Request.VoidOrigAthCode = originalAuthCode;
            }

            // Set for every action whenever the column is non-null, independent of the branches
            // above.
            if (!m_Request[0].Isoriginal_trans_idNull())
            {
                Request.OrigTransId = m_Request[0].original_trans_id;
            }

            Request.AllowSplit = AllowSplit;
            Request.SplitNumber = SplitNumber;

            // payl_trans_id serves as both the transaction ID and the message identifier; the
            // identifier is what gets logged before serialization.
            Request.RenvoliaTransactionId = m_Request[0].payl_trans_id;
            Request.CashierNumber = m_Request[0].cashier;
            Request.InvoiceNumber = m_Request[0].req_trans_id;
            Request.MessageIdentifier = m_Request[0].payl_trans_id;
            Request.Action = m_Request[0].action_type;

            // The serial port number is sent even when the device is reached over Ethernet.
            Request.SerialPort = objCrDBSetup.PortNumber.ToString();
            Request.TransTO = TransTimeOut.ToString();

            Request.BatchNumber = m_Request[0].batch_no;
            Request.TableNumber = m_Request[0].table_no;
            Request.CardType = m_Request[0].CardType;
            // request_type "15", "16" and "17" map to EBT types "1", "2" and "3"; any other value
            // marks the request as non-EBT with type "0".
            switch (m_Request[0].request_type)
            {
                case "15":
                    Request.IsEBT = true;
                    Request.EBTType = "1";
                    break;
                case "16":
                    Request.IsEBT = true;
                    Request.EBTType = "2";
                    break;
                case "17":
                    Request.IsEBT = true;
                    Request.EBTType = "3";
                    break;
                default:
                    Request.IsEBT = false;
                    Request.EBTType = "0"; 
                    break;
            }
            Request.CustomValue.ProcMerchantID = GlobalParams.DefaultCRDBMerchantID;
            Request.CustomValue.TerminalUsageAuthKey = objCrDBSetup.AuthorizedKey1;
            Request.CustomValue.TerminalUsageAuthKey2 = objCrDBSetup.AuthorizedKey2;
            Request.CustomValue.TerminalTransCounter = objCrDBSetup.TransCounter.ToString();
            Request.CustomValue.TerminalAuthKey = objCrDBSetup.AuthKey;
            Request.CustomValue.Country = GlobalParams.PAYLSetup.Country;
            Request.CustomValue.GprsID = m_Request[0].terminal_no;
            Request.CustomValue.MerchantTerminalId = objCrDBSetup.MerchantTerminalId;
            Request.CustomValue.TerminalProtocolType = objCrDBSetup.TerminalProtocolType;

            Request.Country = GlobalParams.PAYLSetup.Country;
            Request.UUIDTerminal = objCrDBSetup.UUIDTerminal;

            // For Ethernet devices CompType carries the terminal IP; for anything else it is the
            // literal "SERIAL".
            if (objCrDBSetup.DeviceCommType == (MiscCommProp.PinPadCommType)DeviceComType.Ethernet)
                Request.CompType = objCrDBSetup.TermIP;
            else
                Request.CompType = MiscCommProp.PinPadCommType.SERIAL.ToString().ToUpper();

            Logger.WriteDebugLog("msg to send: " + Request.MessageIdentifier);
            // The populated object stays in the Request property after the string is returned.
            return Request.SerializeRequest();
        }
    }
}
