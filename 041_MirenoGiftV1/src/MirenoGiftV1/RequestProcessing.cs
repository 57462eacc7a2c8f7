/*
 * Turns one serialized gift-card request into one serialized response by calling a SOAP card
 * service over HTTP. The constructor picks a reachable host and builds the service client once.
 * ProcessMessage then deserializes the request into a shared request object, resets the shared
 * response object and routes by action code to one implementation method. Each implementation
 * method copies request fields into a service request and calls one service operation, or two for
 * VIP fund and redeem. It then fills the shared response through the SetResp helpers. Because
 * request, response and conversion flag are instance state, calls to ProcessMessage on one
 * instance must not overlap.
 */
namespace MirenoGiftV1
{
    using System;
    using System.Diagnostics;
    using System.Linq;
    using System.Security.Cryptography;
    using System.Security.Cryptography.X509Certificates;
    using System.ServiceModel;
    using System.Xml;
    using ca.renvolia.www.GiftCardAPI;

    /// <summary>
    /// Holds per-call state in fields. Each ProcessMessage call overwrites the request and response
    /// objects that the implementation methods and setters read and write.
    /// </summary>
    internal class RequestProcessing
    {
        /// <summary>
        /// Set when the account number was prefixed with "00" during conversion. SetRespVerbiage
        /// reads it to remove that prefix from text sent back. Nothing in this class sets it back
        /// to false.
        /// </summary>
        private bool m_bCrdNoConverted;
        /// <summary>
        /// Built once in the constructor. Its operation timeout is reset from the request on every
        /// ProcessMessage call.
        /// </summary>
        private CardServiceClient m_cGiftCardClient;
        /// <summary>
        /// Holds the host timeout in milliseconds. The initial 15000 is replaced on each call by
        /// the parsed TransTO value or by 24000.
        /// </summary>
        private int m_intHostCommTO = 15000;
        /// <summary>
        /// Account-number prefix that triggers "00" prefixing. Blank or whitespace turns conversion
        /// off.
        /// </summary>
        private string m_strCrdConvLdingNo = "";
        /// <summary>
        /// Reused across calls. DeSerializeXMLRequest fills this same instance each time instead of
        /// creating a new one.
        /// </summary>
        private ZenbeVia.ProcessorRequestParam m_strctReq = new ZenbeVia.ProcessorRequestParam();
        private ZenbeVia.ProcessorResponseParam m_strctResp = new ZenbeVia.ProcessorResponseParam();

        /// <summary>
        /// Picks the primary host if its service answers on HostPort, otherwise the secondary host
        /// when one is given. If neither answers it throws, so no instance exists without a chosen
        /// host. Both hosts share the same port.
        /// </summary>
        public RequestProcessing(string HostIP, int HostPort, string Host2ndIP, string ConvLeadingNo)
        {
            // Stays empty only on the throwing path, so the endpoint below always gets a real
            // host.
            string myIPAdd = "";
            PayLTool.NetworkTools myNetwork = new PayLTool.NetworkTools();

            //Get WCF host address
            if (myNetwork.IsWCFHostOnLine(HostIP, HostPort))
            {
                myIPAdd = HostIP;
            }
            else if (Host2ndIP != "" && myNetwork.IsWCFHostOnLine(Host2ndIP, HostPort))
            {
                myIPAdd = Host2ndIP;
            }
            else
            {
                // Raised for both an unreachable primary with no secondary and two unreachable
                // hosts, with one generic message.
                throw new Exception("Error communicating with host");
            }

            //Get gift convert code
            m_strCrdConvLdingNo = ConvLeadingNo;
            //Initialize WCF client
            var uriValue = @"http://HOSTIP:HOSTPORT/RenvoliaCardSvc/CardService.svc/soapCardSvc";
            var endPointAddress = new EndpointAddress(uriValue.Replace("HOSTIP",myIPAdd).Replace("HOSTPORT", HostPort.ToString()));
            // Plain BasicHttpBinding over http, with no transport security configured on it.
            var binding = new BasicHttpBinding();
            // 67108864 bytes is 64 × 1024 × 1024. This raises the reply size limit so large
            // replies, such as card transaction lists, are not rejected.
            binding.MaxReceivedMessageSize = 67108864;//64M
            m_cGiftCardClient = new CardServiceClient(binding, endPointAddress);
        }

        #region Process Message

        /// <summary>
        /// Runs one request through deserialize, validation, card-number conversion, timeout setup
        /// and dispatch, and always returns a serialized response. Failures become response codes:
        /// 10005 for a short account number, -2 for a timeout, and -1 for an unknown action or any
        /// other exception, with the message as verbiage.
        /// </summary>
        public string ProcessMessage(string Parameters)
        {
            // Exceptions thrown by the implementation methods land here, including the "Error
            // communicating with host" raised on EndpointNotFoundException and FormatException
            // from parsing amounts or POS numbers.
            try
            {
                //Get host parameters from CBReqMireno
                m_strctResp = new ZenbeVia.ProcessorResponseParam();
                //1.deserialize request
                m_strctReq.DeSerializeXMLRequest(Parameters);

                //2.set response card type 
                m_strctResp.CardType = "PTREEGC";

                //3.check values
                if (m_strctReq.AccountNumber.Length <= 2 && m_strctReq.Action != "90" && m_strctReq.Action != "91")
                {
                    // The account number must be longer than two characters for every action
                    // except the gift-order actions 90 and 91, whose request builder never sends a
                    // card number.
                    SetRespRetCode(10005);
                    // Returns early with only CardType and ResponseCode set. Dispatch and the
                    // timeout change are skipped.
                    return WriteTransResult();
                }

                // check card number conversion
                if (m_strCrdConvLdingNo.Trim().Length > 0 && m_strctReq.AccountNumber.StartsWith(m_strCrdConvLdingNo))
                {
                    // With prefix "6011", account "601199" becomes "00601199" before it is sent to
                    // the host. SetRespVerbiage later maps the prefixed number back.
                    m_strctReq.AccountNumber = "00" + m_strctReq.AccountNumber;
                    m_bCrdNoConverted = true;
                }

                //4.Check timeout
                if (!int.TryParse(m_strctReq.TransTO, out m_intHostCommTO))
                {
                    // A missing or non-numeric TransTO falls back to 24000 ms. TryParse has
                    // already put 0 in the field, so this assignment is needed.
                    m_intHostCommTO = 24000;
                }

                // Integer division truncates milliseconds to whole seconds. 24000 gives 24 s and
                // 2500 gives 2 s, and values under 1000 give a zero timeout.
                m_cGiftCardClient.InnerChannel.OperationTimeout = new TimeSpan(0, 0, m_intHostCommTO / 1000);

                //5.route to process function
                switch (m_strctReq.Action)
                {
                    case "00": //normal fund trans
                    case "01": //normal fund trans, with mobile device param
                    case "80": //VIP fund trans
                        CardFund();
                        break;
                    case "10": //normal redeem trans
                    case "11": //normal redeem trans, with mobile device param
                    case "81": //VIP redeem trans
                        CardRedeem();
                        break;
                    case "30": //void
                        CardVoidTrans();
                        break;
                    case "20": //balance
                        CardBalance();
                        break;
                    case "50": //reversal
                        CardReversal();
                        break;
                    case "40": //host commit
                        CardCommitTrans();
                        break;
                    case "21": //last 10 transaction
                        CardTransInq();
                        break;
                    case "90": //Orders gift list
                        GiftCards_Order();
                        break;
                    case "91": //Orders gift list - commit
                        GiftCards_OrderCommit();
                        break;
                    case "17": //Pre-auth card redeem trans
                        CardRedeemPreauth();
                        break;
                    case "18": //Pre-auth card redeem confirmation/commit trans
                        CardRedeemPreauthCommit();
                        break;
                    case "19": //Pre-auth card redeem cancelation trans
                        CardRedeemPreauthCancel();
                        break;
                    default:
                        // Unknown action codes get -1 and a message naming the code. No service
                        // call is made.
                        SetRespRetCode(-1);
                        SetRespVerbiage("Unsupported functionality: " + m_strctReq.Action);
                        break;
                }
            }
            catch (TimeoutException)
            {
                // A service call that exceeds the operation timeout set above ends here with -2,
                // and other fields keep whatever was set before the timeout.
                SetRespRetCode(-2);
                SetRespVerbiage("Transaction request timed out");
            }
            catch (Exception ex)
            {
                // Any other failure, including the host-unreachable message thrown by the
                // implementation methods, goes out as -1 with the exception text as verbiage.
                SetRespRetCode(-1);
                SetRespVerbiage(ex.Message);
            }

            // Reached after dispatch or after either catch, so every path returns a serialized
            // response.
            return WriteTransResult();
        }

        #endregion

        #region Write Response

        /// <summary>
        /// Wirte transaction result back to acquirer
        /// </summary>
        /// <returns></returns>
        private string WriteTransResult()
        {
            // Serializes only the response object. The request object is not echoed back.
            return m_strctResp.SerializeResponse();
        }
        #endregion

        #region Utility Functions

        /// <summary>
        /// Corresponding to WriteField(48, RetVal)
        /// response field 48, any AdditionalData: additional response data return from processor. It is only returned from certain processors.
        /// </summary>
        /// <param name="RetVal">Verbiage</param>
        internal void SetRespVerbiage(string RetVal)
        {
            // Replaces every occurrence of the prefixed account number in the text with the number
            // minus its first two characters. This keeps the added "00" out of host messages and
            // transaction history. The length check keeps Substring(2) in range.
            if (m_bCrdNoConverted && m_strctReq.AccountNumber != null && m_strctReq.AccountNumber.Length > 2)
            {
                // converted card no here
                m_strctResp.Verbiage = RetVal.Replace(m_strctReq.AccountNumber, m_strctReq.AccountNumber.Substring(2));
            }
            else
            {
                m_strctResp.Verbiage = RetVal;
            }
        }

        /// <summary>
        /// Corresponding to WriteField(39, RetVal)
        /// response field 39, response code
        /// </summary>
        /// <param name="Retcode"></param>
        internal void SetRespRetCode(int Retcode)
        {
            // Stores the code as decimal text, so -2 becomes "-2" and 10005 becomes "10005".
            m_strctResp.ResponseCode = Retcode.ToString();
        }

        /// <summary>
        /// Corresponding to WriteField(54, RetVal)
        /// response field 54, additional account amount for Deno
        /// </summary>
        /// <param name="RetVal">Card Ending Balance</param>
        internal void SetRespCrdBal(decimal RetVal)
        {
            // Uses decimal.ToString in the current culture, so the decimal separator follows the
            // machine's culture settings.
            m_strctResp.CardBalance = RetVal.ToString();
        }

        /// <summary>
        /// use field 54 value to return integer value (eg. value = 309985)
        /// </summary>
        /// <param name="RetVal">int value</param>
        internal void SetCardStatus(int RetVal)
        {
            // Stores the status as a number, unlike the string-valued fields set by the other
            // setters.
            m_strctResp.CardStatus = RetVal;
        }
        /// <summary>
        /// Corresponding to WriteField(4, RetVal)
        /// response field 4, transaction amount sent
        /// </summary>
        /// <param name="RetVal">Transaction Amount</param>
        internal void SetRespProcessAmt(string RetVal)
        {
            // A null or empty amount leaves ApprovedAmount unset instead of failing.
            if (!String.IsNullOrEmpty(RetVal))
            {
                // Converts a currency amount to whole cents and truncates extra digits. "12.34"
                // gives 1234 and "12.345" also gives 1234, while a non-numeric amount throws
                // FormatException.
                m_strctResp.ApprovedAmount = ((int)(decimal.Parse(RetVal) * 100)).ToString();
            }
        }

        /// <summary>
        /// use field 54 value to return integer value (eg. value = 20)
        /// </summary>
        /// <param name="value">int value</param>
        internal void SetVIPRewardPercentage(int value)
        {
            // Writes the integer into CardBalance, the same field SetRespCrdBal uses, so whichever
            // runs last wins.
            m_strctResp.CardBalance = value.ToString();
        }        

        /// <summary>
        /// Corresponding to WriteField(11, RetVal)
        /// response field 11, approval code in our sys it is transaction ID
        /// </summary>
        /// <param name="RetVal">Transaction ID</param>
        internal void SetRespTransID(string RetVal)
        {
            // Keeps only the text before the first colon when the colon is past position 0.
            // "T123:5" gives "T123", while ":5" is kept whole because IndexOf returns 0.
            if (RetVal.IndexOf(":") > 0)
            {
                m_strctResp. AuthCode = RetVal.Substring(0, RetVal.IndexOf(":"));
            }
            else
            {
                m_strctResp.AuthCode = RetVal;
            }
        }

        /// <summary>
        /// Corresponding to WriteField(97, RetVal)
        /// response field 97, settlement date
        /// </summary>
        /// <param name="RetVal">settlement date</param>
        internal void SetRespTransDate(string RetVal)
        {
            // Stores the given text as is; callers pass the local date in the current culture's
            // short format.
            m_strctResp.TransDate = RetVal;
        }

        /// <summary>
        /// Corresponding to WriteField(12, RetVal)
        /// response field 12, Time at terminal when transaction retrieved
        /// </summary>
        /// <param name="RetVal">local time</param>
        internal void SetRespTransTime(string RetVal)
        {
            // Callers pass the local clock time in the current culture's short time format.
            m_strctResp.TransTime = RetVal;
        }

        /// <summary>
        /// Corresponding to WriteField(16, RetVal)
        /// response field 16, Date, Coversion 
        /// </summary>
        /// <param name="RetVal">Card expiration date</param>
        internal void SetRespCardExpDt(string RetVal)
        {
            m_strctResp.CardExpirationDate = RetVal;
        }

        /// <summary>
        /// Corresponding to WriteField(53, RetVal)
        /// response field 53, reserved for ATM/debit card network use.This data element is strongly recommended for transactions involving online ATM and debit cards. If available, this data element should be a minimum of one characterin length.The first character should be the two-digit values as defined in account type in which the requested account transaction will take place.The second character should be a zero.
        /// </summary>
        /// <param name="value">Customer Reward Percentage</param>
        internal void SetRespVIPRewardPercentage(int value)
        {
            // Unlike SetVIPRewardPercentage, this writes the dedicated VIPRewardPercentage field
            // and leaves CardBalance alone.
            m_strctResp.VIPRewardPercentage = value;
        }

        #endregion

        #region Implementation methods

        /// <summary>
        /// Loads value onto a card. Action 80 calls VIPFund and the other fund actions call Fund.
        /// On approval it returns transaction ID, new balance, local date and time, and the
        /// approved amount in cents.
        /// </summary>
        private void CardFund()
        {
            var cardTransReq = new CardTransRequest();
            CardTransResponse myResponse;

            try
            {

                cardTransReq.CardNo = m_strctReq.AccountNumber;
                // The request amount is text in currency units and the host takes integer cents.
                // "25.00" gives 2500, with truncation past two decimals.
                cardTransReq.TransAmount = (int)(decimal.Parse(m_strctReq.Amount) * 100);
                cardTransReq.CardCurrency = m_strctReq.CurrencyCode;
                cardTransReq.CashierID = m_strctReq.Cashier;
                cardTransReq.ClientID = m_strctReq.ClientRegisterID;
                cardTransReq.TransRef = m_strctReq.MessageIdentifier;
                cardTransReq.TransLoc = m_strctReq.LocID;
                cardTransReq.TransReg = m_strctReq.RegID;
                // int.Parse throws FormatException on a non-numeric POS number. That surfaces as
                // response code -1 through ProcessMessage.
                cardTransReq.ClientTransNo = int.Parse(m_strctReq.POSTransNo);
                cardTransReq.ClientTransNoOriginal = m_strctReq.POSTransNoOriginal;//added 3.x release
                cardTransReq.Memo = m_strctReq.Memo;//added 4.x release

                //Call Method
                if(m_strctReq.Action=="80")
                {
                    // Action 80 is the only fund action routed to the VIP operation; 00 and 01
                    // both use Fund.
                    myResponse = m_cGiftCardClient.VIPFund(cardTransReq);
                }
                else
                {
                    myResponse = m_cGiftCardClient.Fund(cardTransReq);
                }
            }
            catch (EndpointNotFoundException)
            {
                // Rethrown with a generic message so ProcessMessage reports -1 and this text.
                // Other exceptions, including TimeoutException, pass through unchanged.
                throw new Exception("Error communicating with host");
            }
            catch
            {
                throw;
            }


            // On a decline, only the host code and detail are returned. The balance, date and
            // amount fields are left unset.
            if (myResponse.ResponseCode != (int)GiftReturnCode.Approved)
            {
                SetRespRetCode((int)myResponse.ResponseCode);
                SetRespVerbiage(myResponse.ResponseDetail);
                return;
            }
            // The host's approved code is copied into the response, so the reply uses the host's
            // numeric code for approval.
            SetRespRetCode((int)GiftReturnCode.Approved);
            SetRespTransID(myResponse.TransID);
            // The host balance is cast to decimal before formatting. Any fractional part the host
            // sends is kept as text.
            SetRespCrdBal((decimal)myResponse.CardBalance);
            SetRespTransDate(DateTime.Today.ToShortDateString());
            SetRespTransTime(DateTime.Now.ToShortTimeString());
            SetRespProcessAmt(m_strctReq.Amount);
        }

        /// <summary>
        /// Takes value off a card and follows the same request, decline and approval steps as
        /// CardFund. Here action 81 selects VIPRedeem and no Memo is sent.
        /// </summary>
        private void CardRedeem()
        {
            var objCardTransReq = new CardTransRequest();
            CardTransResponse myResponse;

            try
            {

                objCardTransReq.CardNo = m_strctReq.AccountNumber;
                objCardTransReq.TransAmount = (int)(decimal.Parse(m_strctReq.Amount) * 100);
                objCardTransReq.CardCurrency = m_strctReq.CurrencyCode;
                objCardTransReq.CashierID = m_strctReq.Cashier;
                objCardTransReq.ClientID = m_strctReq.ClientRegisterID;
                objCardTransReq.TransRef = m_strctReq.MessageIdentifier;
                objCardTransReq.TransLoc = m_strctReq.LocID;
                objCardTransReq.TransReg = m_strctReq.RegID;
                objCardTransReq.ClientTransNo = int.Parse(m_strctReq.POSTransNo);
                objCardTransReq.ClientTransNoOriginal = m_strctReq.POSTransNoOriginal;//added 3.x release

                //Call Method
                if (m_strctReq.Action == "81")
                {
                    // Action 81 is the only redeem action routed to the VIP operation; 10 and 11
                    // use Redeem.
                    myResponse = m_cGiftCardClient.VIPRedeem(objCardTransReq);
                }
                else
                {
                    myResponse = m_cGiftCardClient.Redeem(objCardTransReq);
                }
            }
            catch (EndpointNotFoundException)
            {
                throw new Exception("Error communicating with host");
            }
            catch
            {
                throw;
            }

            // A declined redeem returns the host code and detail only, with no balance,
            // transaction ID or amount.
            if (myResponse.ResponseCode != (int)GiftReturnCode.Approved)
            {
                SetRespRetCode((int)myResponse.ResponseCode);
                SetRespVerbiage(myResponse.ResponseDetail);
                return;
            }

            SetRespRetCode((int)GiftReturnCode.Approved);
            SetRespTransID(myResponse.TransID);
            SetRespCrdBal((decimal)myResponse.CardBalance);
            SetRespTransDate(DateTime.Today.ToShortDateString());
            SetRespTransTime(DateTime.Now.ToShortTimeString());
            SetRespProcessAmt(m_strctReq.Amount);
        }

        /// <summary>
        /// Places a pre-authorization hold through RedeemAuth, with the same fields as a redeem.
        /// The transaction ID returned here is what a later commit or cancel refers to.
        /// </summary>
        private void CardRedeemPreauth()
        {
            var objCardTransReq = new CardTransRequest();
            CardTransResponse myResponse;

            try
            {

                objCardTransReq.CardNo = m_strctReq.AccountNumber;
                objCardTransReq.TransAmount = (int)(decimal.Parse(m_strctReq.Amount) * 100);
                objCardTransReq.CardCurrency = m_strctReq.CurrencyCode;
                objCardTransReq.CashierID = m_strctReq.Cashier;
                objCardTransReq.ClientID = m_strctReq.ClientRegisterID;
                objCardTransReq.TransRef = m_strctReq.MessageIdentifier;
                objCardTransReq.TransLoc = m_strctReq.LocID;
                objCardTransReq.TransReg = m_strctReq.RegID;
                objCardTransReq.ClientTransNo = int.Parse(m_strctReq.POSTransNo);
                objCardTransReq.ClientTransNoOriginal = m_strctReq.POSTransNoOriginal;//added 3.x release

                //Call Method                
                myResponse = m_cGiftCardClient.RedeemAuth(objCardTransReq);
            }
            catch (EndpointNotFoundException)
            {
                throw new Exception("Error communicating with host");
            }
            catch
            {
                throw;
            }

            // A declined hold returns only the host code and detail text.
            if (myResponse.ResponseCode != (int)GiftReturnCode.Approved)
            {
                SetRespRetCode((int)myResponse.ResponseCode);
                SetRespVerbiage(myResponse.ResponseDetail);
                return;
            }

            SetRespRetCode((int)GiftReturnCode.Approved);
            SetRespTransID(myResponse.TransID);
            SetRespCrdBal((decimal)myResponse.CardBalance);
            SetRespTransDate(DateTime.Today.ToShortDateString());
            SetRespTransTime(DateTime.Now.ToShortTimeString());
            SetRespProcessAmt(m_strctReq.Amount);
        }

        /// <summary>
        /// Confirms an earlier hold through RedeemAuthCommit. It differs from the hold request by
        /// sending PreAuthReference so the host can find the hold.
        /// </summary>
        private void CardRedeemPreauthCommit()
        {
            var objCardTransReq = new CardTransRequest();
            CardTransResponse myResponse;

            try
            {
                objCardTransReq.CardNo = m_strctReq.AccountNumber;
                objCardTransReq.TransAmount = (int)(decimal.Parse(m_strctReq.Amount) * 100);
                objCardTransReq.CardCurrency = m_strctReq.CurrencyCode;
                objCardTransReq.CashierID = m_strctReq.Cashier;
                objCardTransReq.ClientID = m_strctReq.ClientRegisterID;
                objCardTransReq.TransRef = m_strctReq.MessageIdentifier;
                objCardTransReq.TransLoc = m_strctReq.LocID;
                objCardTransReq.TransReg = m_strctReq.RegID;
                // Links this commit to the earlier hold. The value comes straight from the
                // request.
                objCardTransReq.PreAuthReference = m_strctReq.PreAuthReference;
                objCardTransReq.ClientTransNo = int.Parse(m_strctReq.POSTransNo);
                objCardTransReq.ClientTransNoOriginal = m_strctReq.POSTransNoOriginal;//added 3.x release

                //Call Method
                myResponse = m_cGiftCardClient.RedeemAuthCommit(objCardTransReq);
            }
            catch (EndpointNotFoundException)
            {
                throw new Exception("Error communicating with host");
            }
            catch
            {
                throw;
            }

            // A declined commit returns only the host code and detail text.
            if (myResponse.ResponseCode != (int)GiftReturnCode.Approved)
            {
                SetRespRetCode((int)myResponse.ResponseCode);
                SetRespVerbiage(myResponse.ResponseDetail);
                return;
            }

            SetRespRetCode((int)GiftReturnCode.Approved);
            SetRespTransID(myResponse.TransID);
            SetRespCrdBal((decimal)myResponse.CardBalance);
            SetRespTransDate(DateTime.Today.ToShortDateString());
            SetRespTransTime(DateTime.Now.ToShortTimeString());
            SetRespProcessAmt(m_strctReq.Amount);
        }

        /// <summary>
        /// Releases an earlier hold through RedeemAuthCancel, using PreAuthReference to name it. On
        /// approval it returns balance, date and time, and no approved amount.
        /// </summary>
        private void CardRedeemPreauthCancel()
        {
            var objCardTransReq = new CardTransRequest();
            CardTransResponse myResponse;

            try
            {
                objCardTransReq.CardNo = m_strctReq.AccountNumber;
                objCardTransReq.TransAmount = (int)(decimal.Parse(m_strctReq.Amount) * 100);
                objCardTransReq.CardCurrency = m_strctReq.CurrencyCode;
                objCardTransReq.CashierID = m_strctReq.Cashier;
                objCardTransReq.ClientID = m_strctReq.ClientRegisterID;
                objCardTransReq.PreAuthReference = m_strctReq.PreAuthReference;
                objCardTransReq.TransRef = m_strctReq.MessageIdentifier;
                objCardTransReq.TransLoc = m_strctReq.LocID;
                objCardTransReq.TransReg = m_strctReq.RegID;
                objCardTransReq.ClientTransNo = int.Parse(m_strctReq.POSTransNo);
                objCardTransReq.ClientTransNoOriginal = m_strctReq.POSTransNoOriginal;//added 3.x release

                //Call Method                
                myResponse = m_cGiftCardClient.RedeemAuthCancel(objCardTransReq);
            }
            catch (EndpointNotFoundException)
            {
                throw new Exception("Error communicating with host");
            }
            catch
            {
                throw;
            }

            // A declined cancel returns only the host code and detail text.
            if (myResponse.ResponseCode !=(int)GiftReturnCode.Approved)
            {
                SetRespRetCode((int)myResponse.ResponseCode);
                SetRespVerbiage(myResponse.ResponseDetail);
                return;
            }

            SetRespRetCode((int)GiftReturnCode.Approved);
            // The auth code comes from the request's own MessageIdentifier, not from a host
            // transaction ID.
            SetRespTransID(m_strctReq.MessageIdentifier);
            SetRespCrdBal((decimal)myResponse.CardBalance);
            SetRespTransDate(DateTime.Today.ToShortDateString());
            SetRespTransTime(DateTime.Now.ToShortTimeString());
        }

        /// <summary>
        /// Voids an earlier transaction named by VoidTransID through VoidTrans. No amount or
        /// currency is sent, and approval returns balance, date and time only.
        /// </summary>
        private void CardVoidTrans()
        {
            var myCardTransReq = new CardTransVoidRequest();
            CardTransResponse myResponse;

            try
            {

                myCardTransReq.CardNo = m_strctReq.AccountNumber;

                myCardTransReq.TransRef = m_strctReq.MessageIdentifier;//modified (client trans no is not returned)

                myCardTransReq.ClientID = m_strctReq.ClientRegisterID;
                int i = 0;
                // Unlike the other card methods, a non-numeric POS number does not fail here.
                // ClientTransNo is just left at its default.
                if (int.TryParse(m_strctReq.POSTransNo, out i))
                {
                    myCardTransReq.ClientTransNo = i;
                }
                myCardTransReq.TransLoc = m_strctReq.LocID;
                myCardTransReq.TransReg = m_strctReq.RegID;
                // The transaction to void is identified by the client's VoidTransID field.
                myCardTransReq.OrigTransRef = m_strctReq.VoidTransID;

                myCardTransReq.CashierID = m_strctReq.Cashier;

                myResponse = m_cGiftCardClient.VoidTrans(myCardTransReq);
            }
            catch (EndpointNotFoundException)
            {
                throw new Exception("Error communicating with host");
            }
            catch
            {
                throw;
            }

            // A declined void returns only the host code and detail text.
            if (myResponse.ResponseCode != (int)GiftReturnCode.Approved)
            {
                SetRespRetCode((int)myResponse.ResponseCode);
                SetRespVerbiage(myResponse.ResponseDetail);
                return;
            }

            SetRespRetCode((int)GiftReturnCode.Approved);
            SetRespCrdBal((decimal)myResponse.CardBalance);
            SetRespTransDate(DateTime.Today.ToShortDateString());
            SetRespTransTime(DateTime.Now.ToShortTimeString());
        }

        /// <summary>
        /// Reads card info through GetCardInfo2 and reports approved with no host response code
        /// checked. A failed call can only show up as an exception. It returns balance, VIP reward
        /// percentage and card status.
        /// </summary>
        private void CardBalance()
        {
            var cardInfo = new CardInfo();
            try
            {
                cardInfo = m_cGiftCardClient.GetCardInfo2(m_strctReq.ClientRegisterID, m_strctReq.AccountNumber);
            }
            catch (EndpointNotFoundException)
            {
                throw new Exception("Error communicating with host");
            }
            catch
            {
                throw;
            }
            
            SetRespRetCode((int)GiftReturnCode.Approved);
            SetRespCrdBal((decimal)cardInfo.CurrentBalance);
            // Uses the setter that writes the dedicated percentage field, so the balance set just
            // before is kept.
            SetRespVIPRewardPercentage(cardInfo.VIPRewardPercentage);
            SetCardStatus(cardInfo.GiftCardStatus);//add 2014.02.21
        }

        /// <summary>
        /// Reuses GetCardInfo2 and returns the card's transaction list as verbiage, wrapped in
        /// TransHistory tags. Like CardBalance, it reports approved whenever the call returns.
        /// </summary>
        private void CardTransInq()
        {
            var cardInfo = new CardInfo();
            try
            {
                cardInfo = m_cGiftCardClient.GetCardInfo2(m_strctReq.ClientRegisterID, m_strctReq.AccountNumber);
            }
            catch (EndpointNotFoundException)
            {
                throw new Exception("Error communicating with host");
            }
            catch
            {
                throw;
            }

            SetRespRetCode((int)GiftReturnCode.Approved);
            SetRespCrdBal((decimal)cardInfo.CurrentBalance);
            // The list is added as raw text between the tags. Going through SetRespVerbiage also
            // strips the "00" prefix from converted card numbers inside the history.
            SetRespVerbiage("<TransHistory>" + cardInfo.CardTransList + "</TransHistory>");
        }

        /// <summary>
        /// Sends a reversal with the card, amount and reference fields. Unlike fund and redeem it
        /// sets no ClientTransNo, so no POS number is parsed. On approval only the response code is
        /// set.
        /// </summary>
        private void CardReversal()
        {
            var objCardTransReq = new CardTransRequest();
            CardTransResponse myResponse;

            try
            {

                objCardTransReq.CardNo = m_strctReq.AccountNumber;
                objCardTransReq.TransAmount = (int)(decimal.Parse(m_strctReq.Amount) * 100);
                objCardTransReq.CardCurrency = m_strctReq.CurrencyCode;
                objCardTransReq.CashierID = m_strctReq.Cashier;
                objCardTransReq.ClientID = m_strctReq.ClientRegisterID;
                objCardTransReq.TransRef = m_strctReq.MessageIdentifier;
                objCardTransReq.TransLoc = m_strctReq.LocID;
                objCardTransReq.TransReg = m_strctReq.RegID;
                objCardTransReq.ClientTransNoOriginal = m_strctReq.POSTransNoOriginal;//added 3.x release

                //Call Method
                myResponse = m_cGiftCardClient.Reversal(objCardTransReq);



            }
            catch (EndpointNotFoundException)
            {
                throw new Exception("Error communicating with host");
            }
            catch
            {
                throw;
            }

            // A declined reversal returns only the host code and detail text.
            if (myResponse.ResponseCode != (int)GiftReturnCode.Approved)
            {
                SetRespRetCode((int)myResponse.ResponseCode);
                SetRespVerbiage(myResponse.ResponseDetail);
                return;
            }
            SetRespRetCode((int)GiftReturnCode.Approved);
        }

        /// <summary>
        /// Commits a transaction on the host using only card, client, location, register and
        /// message reference. No amount goes with it, and only the response code comes back on
        /// approval.
        /// </summary>
        private void CardCommitTrans()
        {
            var myCardTransCommitReq = new CardTransCommitRequest();
            CardTransResponse myResponse;

            try
            {
                myCardTransCommitReq.CardNo = m_strctReq.AccountNumber;
                myCardTransCommitReq.ClientID = m_strctReq.ClientRegisterID;
                myCardTransCommitReq.TransLoc = m_strctReq.LocID;
                myCardTransCommitReq.TransRef = m_strctReq.MessageIdentifier;
                myCardTransCommitReq.TransReg = m_strctReq.RegID;

                myResponse = m_cGiftCardClient.CommitTrans(myCardTransCommitReq);

            }
            catch (EndpointNotFoundException)
            {
                throw new Exception("Error communicating with host");
            }
            catch
            {
                throw;
            }

            // A declined commit returns only the host code and detail text.
            if (myResponse.ResponseCode != (int)GiftReturnCode.Approved)
            {
                SetRespRetCode((int)myResponse.ResponseCode);
                SetRespVerbiage(myResponse.ResponseDetail);
                return;
            }
            SetRespRetCode((int)GiftReturnCode.Approved);
        }

        /// <summary>
        /// Creates a gift-card order through GiftCardOrderCreate from customer data in the request.
        /// It returns the same approval fields as fund and redeem.
        /// </summary>
        private void GiftCards_Order()
        {
            var cardTransReq = CreateGiftPromoCardOrder();
            CardTransResponse myResponse;

            try
            {
                myResponse = m_cGiftCardClient.GiftCardOrderCreate(cardTransReq);

            }
            catch (EndpointNotFoundException)
            {
                throw new Exception("Error communicating with host");
            }
            catch
            {
                throw;
            }

            // A declined order returns only the host code and detail text.
            if (myResponse.ResponseCode != (int)GiftReturnCode.Approved)
            {
                SetRespRetCode((int)myResponse.ResponseCode);
                SetRespVerbiage(myResponse.ResponseDetail);
                return;
            }
            SetRespRetCode((int)GiftReturnCode.Approved);
            SetRespTransID(myResponse.TransID);
            SetRespCrdBal((decimal)myResponse.CardBalance);
            SetRespTransDate(DateTime.Today.ToShortDateString());
            SetRespTransTime(DateTime.Now.ToShortTimeString());
            SetRespProcessAmt(m_strctReq.Amount);
        }

        /// <summary>
        /// Commits a gift-card order through GiftCardOrderCommit. It builds the same request as
        /// GiftCards_Order, so the host must match the two by the shared reference fields.
        /// </summary>
        private void GiftCards_OrderCommit()
        {
            var cardTransReq = CreateGiftPromoCardOrder();
            CardTransResponse myResponse;

            try
            {
                myResponse = m_cGiftCardClient.GiftCardOrderCommit(cardTransReq);

            }
            catch (EndpointNotFoundException)
            {
                throw new Exception("Error communicating with host");
            }
            catch
            {
                throw;
            }

            if (myResponse.ResponseCode != (int)GiftReturnCode.Approved)
            {
                SetRespRetCode((int)myResponse.ResponseCode);
                SetRespVerbiage(myResponse.ResponseDetail);
                return;
            }
            SetRespRetCode((int)GiftReturnCode.Approved);
            SetRespTransID(myResponse.TransID);
            SetRespCrdBal((decimal)myResponse.CardBalance);
            SetRespTransDate(DateTime.Today.ToShortDateString());
            SetRespTransTime(DateTime.Now.ToShortTimeString());
            SetRespProcessAmt(m_strctReq.Amount);
        }

        /// <summary>
        /// Builds the request for both gift-order actions. It creates an individual-type order
        /// sourced from LocID, copies customer fields from the request's Customer XML, and attaches
        /// the order's XML to the request. No card number or amount is set on the request.
        /// </summary>
        private CardTransRequest CreateGiftPromoCardOrder()
        {
            var cardTransReq = new CardTransRequest();
            ca.renvolia.www.GiftCardCore.GiftPromoCardOrder giftPromoCardOrder;

            //gift card order section
            giftPromoCardOrder = new ca.renvolia.www.GiftCardCore.GiftPromoCardOrder(
                ca.renvolia.www.GiftCardCore.GiftPromoCardOrder.OrderTypes.Individual, //type: individual or company
                m_strctReq.LocID);//order source id = GIFTLOCID

            // The POS number is stored as text on the order and is also parsed as an integer for
            // ClientTransNo below. A non-numeric value throws there.
            giftPromoCardOrder.POSTransId = m_strctReq.POSTransNo;

            XmlDocument dom = new XmlDocument();
            // With no resolver, no external DTDs or entities are fetched while the customer XML
            // loads.
            dom.XmlResolver = null;
            // Loading malformed XML throws XmlException, which ProcessMessage turns into response
            // code -1.
            dom.InnerXml = m_strctReq.Customer;

            // Expects the customer element to be the document's first node and reads its direct
            // children only. Nested elements under a child are read as that child's combined
            // InnerText.
            foreach (XmlNode em in dom.ChildNodes[0].ChildNodes)
            {
                // Tag names are matched without regard to case, so <Email> and <EMAIL> both fill
                // the email. Unknown tags are skipped, and a repeated tag keeps its last value.
                switch (em.Name.ToUpper())
                {
                    case "CUSTOMERNUMBER":
                        giftPromoCardOrder.CustomerNumber = em.InnerText;
                        break;
                    case "COMPANYNAME":
                        giftPromoCardOrder.CustomerCompanyName = em.InnerText;
                        break;
                    case "NAME":
                        giftPromoCardOrder.CustomerName = em.InnerText;
                        break;
                    case "ADDRESS1":
                        giftPromoCardOrder.CustomerAddress1 = em.InnerText;
                        break;
                    case "ADDRESS2":
                        giftPromoCardOrder.CustomerAddress2 = em.InnerText;
                        break;
                    case "ADDRESS3":
                        giftPromoCardOrder.CustomerAddress3 = em.InnerText;
                        break;
                    case "CITY":
                        giftPromoCardOrder.CustomerCity = em.InnerText;
                        break;
                    case "PROVINCE":
                        giftPromoCardOrder.CustomerProvince = em.InnerText;
                        break;
                    case "COUNTRY":
                        giftPromoCardOrder.CustomerCountry = em.InnerText;
                        break;
                    case "PHONE":
                        giftPromoCardOrder.CustomerPhoneNumber = em.InnerText;
                        break;
                    case "EMAIL":
                        giftPromoCardOrder.CustomerEmailAddress = em.InnerText;
                        break;
                    default:
                        break;
                }
            }

            cardTransReq.CashierID = m_strctReq.Cashier;
            cardTransReq.ClientID = m_strctReq.ClientRegisterID;
            cardTransReq.TransRef = m_strctReq.MessageIdentifier;
            cardTransReq.TransLoc = m_strctReq.LocID;
            cardTransReq.TransReg = m_strctReq.RegID;
            // The same POS number is sent both inside the order XML as text and here as an
            // integer.
            cardTransReq.ClientTransNo = int.Parse(m_strctReq.POSTransNo);
            cardTransReq.ClientTransNoOriginal = m_strctReq.POSTransNoOriginal;
            cardTransReq.Memo = m_strctReq.Memo;
            // The order goes to the host as XML text produced by the order object, after all
            // customer fields above have been set.
            cardTransReq.GiftCardOrder = giftPromoCardOrder.Xml;


            return cardTransReq;
        }
        #endregion
    }
}
