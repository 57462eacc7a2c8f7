/*
 * Exchanges XML files with a point-of-sale system through request and response folders. It reads
 * open checks, posts card and cash payments, removes placeholder authorizations and closes fully
 * paid checks. A request is built as one of the nested request classes and serialized through its
 * Xml property. DropXmlFileForResponse writes it to a request folder and polls a response folder
 * for the matching reply, which the nested response classes parse back. SendRequestToPOS drives
 * the general path: POSRequestToNativeFormat, a fresh id from the static counter that every
 * instance shares, the file exchange, then ParseResponse into a POSResponse. Each exchange needs
 * NativeRequest set and NativeResponse blank first, because DropXmlFileForResponse writes the
 * former and keeps polling until the latter is filled.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text.RegularExpressions;
using System.Threading;
using System.Xml;

using ZenbeVia;

namespace ca.renvolia.POS.ThirdPartyPOS
{
    class POS_POSitouch : AbstractPOS, IPOS
    {
        #region POSitouch Card Mask Constants
        /// <summary>
        /// Each mask is sixteen characters: a six-character prefix, six x characters and four final
        /// characters. GetPositouchCardNumber takes the prefix of one of them when it cannot keep
        /// the card's own first six digits. GetCardTypeByCardPrefix later compares the first six
        /// characters of a stored card number against these same prefixes to recover a type code.
        /// </summary>
        private const string __CARDMASK_AMEX       = "374245xxxxxx0001";
        private const string __CARDMASK_DEBIT      = "123456xxxxxx0001";
        private const string __CARDMASK_DINERS     = "365555xxxxxx0001";
        private const string __CARDMASK_DISCOVER   = "651000xxxxxx0001";
        // Not the debit prefix: GetCardTypeByCardPrefix tells a stored gift authorization from a debit one by it.
        private const string __CARDMASK_GIFT       = "999999xxxxxx0001";
        private const string __CARDMASK_JCB        = "353000xxxxxx0001";
        private const string __CARDMASK_MASTERCARD = "541333xxxxxx0001";
        private const string __CARDMASK_VISA       = "476173xxxxxx0001";
        /// <summary>
        /// The cash prefix is picked by GetPositouchCardNumber for card type CASH, and
        /// GetCardTypeByCardPrefix maps it back to the cash code.
        /// </summary>
        private const string __CARDMASK_CASH       = "000000xxxxxx0001";
        #endregion

        #region POSitouch CardType Constants
        /// <summary>
        /// These numeric codes are written into CardPayment.CardType when a check is closed. When
        /// CardPayment is serialized it compares CardType with the cash code to decide whether to
        /// write its debit tags, so any code equal to the cash value, gift included, loses those
        /// tags.
        /// </summary>
        private const int __CARDTYPE_AMEX        = 3;
        private const int __CARDTYPE_DEBIT       = 0;
        private const int __CARDTYPE_MASTERCARD  = 2;
        private const int __CARDTYPE_VISA        = 1;
        private const int __CARDTYPE_DINERS      = 4;
        private const int __CARDTYPE_DISCOVER    = 6;
        private const int __CARDTYPE_JCB         = 7;
        private const int __CARDTYPE_GIFT        = 9;
        private const int __CARDTYPE_CASH        = 9;
        #endregion

        #region POSitouch File Name Constants
        /// <summary>
        /// The {0} placeholder takes the request id padded to six digits, so id 42 gives
        /// REQ_000042.XML for an open-checks request and OC000042.XML for its reply. The
        /// order-update reply name is a wildcard with no placeholder: those replies are searched
        /// for by pattern and told apart by their content, not by their name.
        /// </summary>
        public const string __OPENCHECKSREQUESTFILENAME = "REQ_{0}.XML";
        public const string __OPENCHECKSRESPONSEFILENAME = "OC{0}.XML";
        public const string __ORDERUPDATEREQUESTFILENAME = "ORDER{0}.XML";
        public const string __ORDERUPDATERESPONSEFILENAME = "OUTP*.XML";
        #endregion

        /// <summary>
        /// Set by ProcessRequest and read by ParseCheckQueryResponse for the server filter and for
        /// choosing the not-found error code. A query reply is therefore parsed against the request
        /// most recently passed to ProcessRequest on this instance.
        /// </summary>
        private POSRequest _request = null;

        /// <summary>
        /// Static, so all instances draw from one sequence that starts at 0 when the process
        /// starts. Each value names a request file and, for order updates, is the reference number
        /// the confirmation must echo.
        /// </summary>
        static int __REQUESTID = 0;

        /// <summary>
        /// NativeRequest holds the text DropXmlFileForResponse writes out, and NativeResponse
        /// receives the reply text it reads back. The polling loop runs only while NativeResponse
        /// is blank, so it must be cleared before each exchange.
        /// </summary>
        public string NativeRequest { get; set; }
        public string NativeResponse { get; set; }

        /// <summary>
        /// SendRequestToPOS adds every exception it catches on this instance; this class never
        /// removes any.
        /// </summary>
        public List<Exception> Exceptions = new List<Exception>();

        /// <summary>
        /// Becomes true after CloseTableIfPaidInFull has run its exchanges with auto-close on,
        /// whether or not the close succeeded. It stays false when auto-close is off or when the
        /// method returns early because the check was missing from the reply or not paid in full.
        /// </summary>
        public bool ProcessingComplete = false;

        public POS_POSitouch()
          : base()
        {
        }


        /// <summary>
        /// Queries the POS for one check, and when its authorizations cover it or cash payments
        /// were supplied, sends a Function 4 order update. That update lists each card
        /// authorization and the merged cash total as payments. cashPayments carries amounts and
        /// tips in cents, and passing any skips the paid-in-full test entirely. Both exchanges run
        /// on a fresh instance, so this object's NativeRequest and NativeResponse are left as they
        /// were, and the outcome is only logged.
        /// </summary>
        public void CloseTableIfPaidInFull(string serverId, string checkId, List<ProcessorResponseParam> cashPayments = null)
        {
            // With auto-close off nothing is sent and ProcessingComplete is not touched.
            if (!AutoCloseCompletedChecks)
            {
                if (_TablePayLog >= 1) RaiseAnnounceLogging(AbstractPOS.LogType.CommLog, "POS_POSitouch.CloseTableIfPaidInFull: Auto-close disabled");
            }
            else
            {
                if (_TablePayLog >= 1) RaiseAnnounceLogging(AbstractPOS.LogType.CommLog, string.Format("POS_POSitouch.CloseTableIfPaidInFull: Verifying if Check {0} is paid in full", checkId));
                // A separate instance holds the exchange text because DropXmlFileForResponse reads
                // and writes the instance's NativeRequest and NativeResponse. A new instance
                // starts with NativeResponse null, which the polling loop treats as blank, so the
                // first exchange can start at once.
                POS_POSitouch pos = new POS_POSitouch();

                POSitouchOpenCheckQueryRequest request = new POSitouchOpenCheckQueryRequest();
                // The counter is shared, so with the last id at 41 this query gets 42. Its request
                // file becomes REQ_000042.XML, and the reply is waited for as OC000042.XML.
                request.ResponseFileId = GetRequestId();
                request.ServerNumber = serverId;
                request.CheckNumber = checkId;

                // PadLeft only widens: id 7 becomes 000007, while an id past 999999 keeps all
                // seven or more digits.
                string fileId = request.ResponseFileId.ToString().PadLeft(6, '0');
                string reqFileName = string.Format(__OPENCHECKSREQUESTFILENAME, fileId);
                string respFileName = string.Format(__OPENCHECKSRESPONSEFILENAME, fileId);
                string reqFileNameAndPath = Path.Combine(OpenChecksRequestPath, reqFileName);
                string respFileNameAndPath = Path.Combine(OpenChecksResponsePath, respFileName);

                pos.NativeRequest = request.Xml;

                if (_TablePayLog >= 1) RaiseAnnounceLogging(AbstractPOS.LogType.CommLog, string.Format("POS_POSitouch.CloseTableIfPaidInFull: Request => {0}", pos.NativeRequest));

                // Query replies are matched by file name alone, so false selects the single-file
                // wait. The last argument is only consulted in order-update mode.
                if (pos.DropXmlFileForResponse(checkId, reqFileNameAndPath, respFileNameAndPath, false, request.ResponseFileId.ToString()))
                {
                    //try to remove the itemdetail tags
                    try
                    {
                        // The pattern removes both paired ItemDetail elements and self-closed
                        // ones. Singleline lets the dot cross line breaks, so a multi-line element
                        // goes as a whole, and the lazy match stops at the first closing tag. Only
                        // the logged copy is stripped; the parse below uses the full reply.
                        string pattern = @"<\s*ItemDetail\b[^>]*>.*?</\s*ItemDetail\s*>|<\s*ItemDetail\b[^>]*/\s*>";
                        string xml_clean = Regex.Replace(pos.NativeResponse, pattern, string.Empty, RegexOptions.Singleline);

                        if (_TablePayLog >= 1) RaiseAnnounceLogging(AbstractPOS.LogType.CommLog, string.Format("POS_POSitouch.CloseTableIfPaidInFull: Response => {0} (ItemDetail removed)", xml_clean));
                    }
                    catch (Exception ex)
                    {
                        RaiseAnnounceLogging(AbstractPOS.LogType.CommLog, string.Format("POS_POSitouch.CloseTableIfPaidInFull: Response ItemDetail stripping exception => {0}", ex.Message));
                    }

                    // The response classes swallow their own parse errors, so malformed XML gives
                    // an empty Checks list and ends in the "No checks returned" branch rather than
                    // an exception.
                    POSitouchOpenCheckQueryResponse response = new POSitouchOpenCheckQueryResponse();
                    response.Xml = pos.NativeResponse;

                    // Check numbers are compared as exact strings, so "0042" in the reply does not
                    // match "42" passed in.
                    if (response.Checks.Any(x => x.CheckHeader.CheckNumber.Equals(checkId)))
                    {
                        Check check = response.Checks.FirstOrDefault(x => x.CheckHeader.CheckNumber.Equals(checkId));
                        // Supplying any cash payment bypasses the paid-in-full test, so the close
                        // is attempted even if card authorizations fall short of the total.
                        if (cashPayments != null && cashPayments.Count > 0)
                        {
                            if (_TablePayLog >= 1) RaiseAnnounceLogging(AbstractPOS.LogType.CommLog, string.Format("POS_POSitouch.CloseTableIfPaidInFull: Check {0} has cash payments, continuing to close", checkId));
                        }
                        else if (!check.PaidInFull)
                        {
                            // The logged paid figure is each authorization's amount less its
                            // gratuity. An authorization of 50.00 with a 5.00 tip therefore logs
                            // 45.00 paid, even though PaidInFull counted the full 50.00 against
                            // the total.
                            if (_TablePayLog >= 1) RaiseAnnounceLogging(AbstractPOS.LogType.CommLog, string.Format("POS_POSitouch.CloseTableIfPaidInFull: Check {0} is not paid in full ({1} due, {2} paid)", checkId, check.CheckHeader.CheckTotal.ToString("f"), check.CreditCardAuthorizations.Sum(a => a.Amount - a.Gratuity).ToString("f")));
                            return;
                        }

                        if (_TablePayLog >= 1) RaiseAnnounceLogging(AbstractPOS.LogType.CommLog, string.Format("POS_POSitouch.CloseTableIfPaidInFull: Check {0} is paid in full, closing check", checkId));

                        // The close gets its own new id, and UpdateOrder.ReferenceNumber is set to
                        // that id just below so that the confirmation can be matched by it.
                        // Reading UpdateOrder.Check and UpdateOrder.Payment here makes both appear
                        // in the XML, while CreditCardAuth is never read in this path and is left
                        // out.
                        POSitouchOrderUpdateRequest ouReq = new POSitouchOrderUpdateRequest();
                        ouReq.ResponseFileId = GetRequestId();
                        ouReq.UpdateOrder.CheckNumber = checkId;
                        ouReq.UpdateOrder.Function = "4";
                        ouReq.UpdateOrder.Check.CheckHeader.CheckNumber = checkId;
                        ouReq.UpdateOrder.Check.CheckHeader.ServerNumber = serverId;

                        //write the reference number
                        ouReq.UpdateOrder.ReferenceNumber = ouReq.ResponseFileId.ToString();

                        // Authorizations are listed in ascending card-number order, each as a
                        // payment of type 3 carrying its amount and gratuity. A blank card number
                        // is sent as sixteen zeros, but the type lookup below still receives the
                        // blank value and so yields the cash code.
                        foreach (CreditCardAuth creditcardAuth in check.CreditCardAuthorizations.OrderBy(a => a.CardNumber))
                        {
                            PaymentDetail pdt = new PaymentDetail();
                            pdt.PaymentAmount = creditcardAuth.Amount;
                            pdt.PaymentTip = creditcardAuth.Gratuity;
                            // The payment amount and the card amount are the same authorization
                            // Amount; the tip appears both as PaymentTip and as the card's
                            // Gratuity.
                            pdt.PaymentType = "3";
                            pdt.CardPayment.Amount = creditcardAuth.Amount;
                            pdt.CardPayment.ApprovalCode = creditcardAuth.ApprovalCode;
                            pdt.CardPayment.CardNumber = !string.IsNullOrWhiteSpace(creditcardAuth.CardNumber) ? creditcardAuth.CardNumber : "0000000000000000";
                            // Card numbers stored by a payment post carry either the card's own
                            // first six digits or a template prefix from GetPositouchCardNumber.
                            // Only the template prefixes are sure to map back to their type here,
                            // since real leading digits that match no mask fall to the Visa code.
                            pdt.CardPayment.CardType = GetCardTypeByCardPrefix(creditcardAuth.CardNumber).ToString();
                            // DebitCard is true only when the prefix matched the debit mask.
                            pdt.CardPayment.DebitCard = pdt.CardPayment.CardType.Equals(__CARDTYPE_DEBIT.ToString()) ? true : false;
                            // The debit processing flag, the xxxx expiry, RestrictEdit and zero
                            // slip copies are fixed for every card line. A line whose type code
                            // equals the cash code drops the two debit tags when written.
                            pdt.CardPayment.DebitProcessing = "Y";
                            pdt.CardPayment.ExpirationDate = "xxxx";
                            pdt.CardPayment.ReferenceNumber = creditcardAuth.ReferenceNumber;
                            pdt.CardPayment.RestrictEdit = true;
                            pdt.CardPayment.SlipCopies = 0;
                            pdt.CardPayment.Gratuity = creditcardAuth.Gratuity;

                            ouReq.UpdateOrder.Payment.PaymentDetail.Add(pdt);
                        }

                        // Cash payments are merged into one payment of type 1. With amounts 1000
                        // and 250 and tips 200 and 0, AmountByCent is 1250 and TipByCent is 200,
                        // giving PaymentAmount 12.50 and PaymentTip 2.00.
                        if (cashPayments != null && cashPayments.Count > 0)
                        {
                            PaymentDetail pdt = new PaymentDetail();
                            int AmountByCent = 0;
                            int TipByCent = 0;
                            foreach (ProcessorResponseParam cPayment in cashPayments)
                            {
                                AmountByCent += Convert.ToInt32(cPayment.ApprovedAmount);
                                TipByCent += Convert.ToInt32(cPayment.Tip);
                            }
                            // The cast to decimal happens before dividing, which keeps the cents:
                            // 1250 / 100 in integers would give 12, while as a decimal it gives
                            // 12.50.
                            pdt.PaymentAmount += (decimal)AmountByCent / 100;
                            pdt.PaymentType = "1";
                            pdt.PaymentTip += (decimal)TipByCent / 100;
                            // A zero cash amount adds no line, even when its tips are non-zero.
                            // This line never reads CardPayment, so it is written with type,
                            // amount and tip only.
                            if (pdt.PaymentAmount != 0)
                            {
                                ouReq.UpdateOrder.Payment.PaymentDetail.Add(pdt);
                            }
                        }

                        // The order-update request file reuses the query's six-digit fileId in its
                        // name. The reply is found instead by searching OUTP*.XML and matching
                        // check and reference numbers.
                        reqFileName = string.Format(__ORDERUPDATEREQUESTFILENAME, fileId);
                        respFileName = __ORDERUPDATERESPONSEFILENAME;
                        reqFileNameAndPath = Path.Combine(OrderRequestPath, reqFileName);
                        respFileNameAndPath = Path.Combine(OrderResponsePath, respFileName);

                        pos.NativeRequest = ouReq.Xml;
                        // Clearing is required because NativeResponse still holds the query reply,
                        // and the polling loop would otherwise end at once and hand that reply
                        // back as the confirmation.
                        pos.NativeResponse = string.Empty;

                        if (_TablePayLog >= 1) RaiseAnnounceLogging(AbstractPOS.LogType.CommLog, string.Format("POS_POSitouch.CloseTableIfPaidInFull: Request => {0}", pos.NativeRequest));

                        // In order-update mode every OUTP reply is read, and only one whose check
                        // number equals checkId and whose reference equals this request's id text
                        // is accepted.
                        if (pos.DropXmlFileForResponse(checkId, reqFileNameAndPath, respFileNameAndPath, true, ouReq.ResponseFileId.ToString()))
                        {
                            if (_TablePayLog >= 1) RaiseAnnounceLogging(AbstractPOS.LogType.CommLog, string.Format("POS_POSitouch.CloseTableIfPaidInFull: Response => {0}", pos.NativeResponse));

                            // OrderConfirmation swallows its own parse errors, so a garbled reply
                            // reaches the ResponseCode test with the default -1 and is logged as a
                            // failure.
                            OrderConfirmation confirm = new OrderConfirmation();
                            confirm.Xml = pos.NativeResponse;

                            // ResponseCode stays -1 when the reply has no Transaction or no
                            // ResponseCode element. That case takes the failure branch, whose log
                            // uses the default text from GetResponseText.
                            if (confirm.Transaction.ResponseCode == 0)
                            {
                                if (_TablePayLog >= 1) RaiseAnnounceLogging(AbstractPOS.LogType.CommLog, string.Format("POS_POSitouch.CloseTableIfPaidInFull: Check {0} successfully closed", checkId));
                            }
                            else
                            {
                                if (_TablePayLog >= 1) RaiseAnnounceLogging(AbstractPOS.LogType.ErrorLog, string.Format("POS_POSitouch.CloseTableIfPaidInFull: Could not close check {0} ({1}: {2})", checkId, confirm.Transaction.ResponseCode, confirm.ResponseText));
                            }
                        }
                        else
                        {
                            // Reached when the request could not be written or no matching
                            // confirmation arrived within the deadline; NativeResponse is blank in
                            // both cases.
                            if (_TablePayLog >= 1) RaiseAnnounceLogging(AbstractPOS.LogType.CommLog, string.Format("POS_POSitouch.CloseTableIfPaidInFull: Response => {0}", pos.NativeResponse));
                        }
                    }
                    else
                    {
                        if (_TablePayLog >= 1) RaiseAnnounceLogging(AbstractPOS.LogType.CommLog, "POS_POSitouch.CloseTableIfPaidInFull: No checks returned");
                        return;
                    }
                }
                else
                {
                    if (_TablePayLog >= 1) RaiseAnnounceLogging(AbstractPOS.LogType.CommLog, string.Format("POS_POSitouch.CloseTableIfPaidInFull: Response => {0}", pos.NativeResponse));
                }

                // Set after every path that reached the exchanges, including a failed query or a
                // failed close.
                this.ProcessingComplete = true;
            }
        }


        /// <summary>
        /// The request is stored first because ParseCheckQueryResponse reads its server filter and
        /// not-found choice from _request rather than from its parameter.
        /// </summary>
        public POSResponse ProcessRequest(POSRequest request)
        {
            _request = request;
            return this.SendRequestToPOS(request);
        }

        /// <summary>
        /// Sends a Function 1 order update whose CreditCardAuth holds only the reference number and
        /// the delete flag, so the POS removes that authorization from the check. The request sets
        /// no UpdateOrder reference and passes an empty one to the wait, so only a confirmation for
        /// this check with a blank reference is accepted. The result is only logged.
        /// </summary>
        private void DeleteAuthorization(Check check, string referenceNumber)
        {
            if (_TablePayLog >= 1) RaiseAnnounceLogging(AbstractPOS.LogType.CommLog, string.Format("POS_POSitouch.DeleteAuthorization: Deleting Cash placeholder authorization for Check {0}", check.CheckHeader.CheckNumber));

            POSitouchOrderUpdateRequest ouReq = new POSitouchOrderUpdateRequest();
            // The new id only names the request file here; UpdateOrder.ReferenceNumber is left
            // blank.
            ouReq.ResponseFileId = GetRequestId();
            ouReq.UpdateOrder.CheckNumber = check.CheckHeader.CheckNumber;
            ouReq.UpdateOrder.Function = "1"; //Call Table Check
            ouReq.UpdateOrder.ErrorLevel = "2"; //Return Error if Check # Not Found
            ouReq.UpdateOrder.CreditCardAuth.DeleteAuthorization = true;
            ouReq.UpdateOrder.CreditCardAuth.ReferenceNumber = referenceNumber;
            ouReq.UpdateOrder.Check.CheckHeader.ServerNumber = check.CheckHeader.ServerNumber;

            string fileId = ouReq.ResponseFileId.ToString().PadLeft(6, '0');
            string reqFileName = string.Format(__ORDERUPDATEREQUESTFILENAME, fileId);
            // The order-update reply name has no placeholder, so the format leaves the OUTP*.XML
            // search pattern unchanged.
            string respFileName = string.Format(__ORDERUPDATERESPONSEFILENAME, fileId);
            string reqFileNameAndPath = Path.Combine(OrderRequestPath, reqFileName);
            string respFileNameAndPath = Path.Combine(OrderResponsePath, respFileName);

            POS_POSitouch pos = new POS_POSitouch();
            pos.NativeRequest = ouReq.Xml;

            // True here means some matching confirmation arrived before the deadline; its
            // ResponseCode is not inspected, so a rejected delete still logs success.
            if (pos.DropXmlFileForResponse(check.CheckHeader.CheckNumber, reqFileNameAndPath, respFileNameAndPath, true, ""))
            {
                if (_TablePayLog >= 1) RaiseAnnounceLogging(AbstractPOS.LogType.CommLog, string.Format("POS_POSitouch.DeleteAuthorization: Delete Cash placeholder success"));
            }
            else
            {
                if (_TablePayLog >= 1) RaiseAnnounceLogging(AbstractPOS.LogType.CommLog, string.Format("POS_POSitouch.DeleteAuthorization: Delete Cash placeholder failed"));
            }
        }

        /// <summary>
        /// Maps a card number to the POS CardType code by comparing its first six characters with
        /// the mask constants, in the order listed. Blank input gives the cash code, and anything
        /// that matches no prefix gives the Visa code. The gift and cash codes share the value 9.
        /// </summary>
        private int GetCardTypeByCardPrefix(string cardNumber)
        {
            if (string.IsNullOrWhiteSpace(cardNumber)) return __CARDTYPE_CASH;

            if (cardNumber.StartsWith(__CARDMASK_AMEX.Substring(0, 6)))         //AMEX        (Per POSitouch Third Party Interface Version 10.10.xxx.xxx) 
                return __CARDTYPE_AMEX;
            else if (cardNumber.StartsWith(__CARDMASK_DEBIT.Substring(0, 6)))   //Debit       (Per POSitouch Third Party Interface Version 10.10.xxx.xxx)
                return __CARDTYPE_DEBIT;
            else if (cardNumber.StartsWith(__CARDMASK_DINERS.Substring(0, 6)))  //Diners Club
                return __CARDTYPE_DINERS;
            else if (cardNumber.StartsWith(__CARDMASK_DISCOVER.Substring(0, 6)))//Discover    (Per POSitouch Third Party Interface Version 10.10.xxx.xxx)
                return __CARDTYPE_DISCOVER;
            else if (cardNumber.StartsWith(__CARDMASK_GIFT.Substring(0, 6)))    //Gift        (Per POSitouch Third Party Interface Version 10.10.xxx.xxx)
                return __CARDTYPE_GIFT;
            else if (cardNumber.StartsWith(__CARDMASK_JCB.Substring(0, 6)))     //JCB         (Per POSitouch Third Party Interface Version 10.10.xxx.xxx)
                return __CARDTYPE_JCB;
            else if (cardNumber.StartsWith(__CARDMASK_MASTERCARD.Substring(0, 6))) //MASTERCARD(Per POSitouch Third Party Interface Version 10.10.xxx.xxx)
                return __CARDTYPE_MASTERCARD;
            else if (cardNumber.StartsWith(__CARDMASK_VISA.Substring(0, 6)))    //VISA        (Per POSitouch Third Party Interface Version 10.10.xxx.xxx) 
                return __CARDTYPE_VISA;
            else if (cardNumber.StartsWith(__CARDMASK_CASH.Substring(0, 6)))
                return __CARDTYPE_CASH;
            // if not, default to VISA 
            return __CARDTYPE_VISA;
        }

        /// <summary>
        /// Builds the masked card number posted with a payment: six leading characters, a run of x
        /// characters, then four trailing digits. The leading six are the card's own first six when
        /// they are all digits and the input is at least twelve long; otherwise they are the prefix
        /// of the mask chosen by cardType. Inputs longer than twelve keep their length, so 19
        /// characters give nine x characters, while shorter ones give six. For example,
        /// "1234567890123456" becomes "123456xxxxxx3456".
        /// </summary>
        private string GetPositouchCardNumber(string cardNumber, string cardType)
        {
            if (_TablePayLog >= 1) RaiseAnnounceLogging(AbstractPOS.LogType.CommLog, string.Format("Card Number: {0}, card type {1}", cardNumber, cardType));

            // maskBin records whether the card's own first six digits are kept. The defaults below
            // stand in when the input has no usable first six or last four.
            bool maskBin = false;

            string last4Digits = "0000";
            string strFirst6Digits = "000000";

            // Workflow providers require the mask be sent, so always mask card data
            int MaskPadLen = cardNumber.Length > 12 ? cardNumber.Length - (6 + 4) : 6;

            // A four-character input is taken as the last four digits and padded with asterisks to
            // sixteen. The digit test below then rejects the leading six, so "1234" with type VISA
            // gives the Visa prefix, six x characters and 1234.
            if (cardNumber.Length == 4)
            {
                cardNumber = string.Format("************{0}", cardNumber);
            }

            // Empty or whitespace text becomes sixteen characters ending in 0000, so the result is
            // the template prefix, six x characters and 0000.
            if (string.IsNullOrWhiteSpace(cardNumber))
            {
                cardNumber = string.Format("************0000");
            }

            // The card's own first six are kept only when all six are decimal digits. For example,
            // "123456******3456" keeps 123456, while "******123456" uses the template prefix.
            if (cardNumber.Length >= 12 && cardNumber.Substring(0, 6).All(c => Char.IsDigit(c)))
            {
                maskBin = true;
                strFirst6Digits = cardNumber.Substring(0, 6);
            }

            // The last four are kept when all four are numeric; trailing text such as "12xx" is
            // replaced by 0000.
            if (cardNumber.Length >= 4 && cardNumber.Substring(cardNumber.Length - 4).All(c => Char.IsNumber(c)))
            {
                last4Digits = cardNumber.Substring(cardNumber.Length - 4);
            }

            string ret = string.Empty;

            string ccType = string.Empty;

            // The card-type text picks the template mask. DEBIT and BANK share the debit mask, and
            // M/C selects Mastercard. Any unlisted or null value falls to Visa, and matching is
            // case-sensitive, so "visa" also takes the default.
            switch (cardType)
            {
                case "AMEX":
                    ccType = __CARDMASK_AMEX;
                    break;
                case "DEBIT":
                case "BANK":
                    ccType = __CARDMASK_DEBIT;
                    break;
                case "DINERS":
                    ccType = __CARDMASK_DINERS;
                    break;
                case "DISCOVER":
                    ccType = __CARDMASK_DISCOVER;
                    break;
                case "GIFT":
                    ccType = __CARDMASK_GIFT;
                    break;
                case "JCB":
                    ccType = __CARDMASK_JCB;
                    break;
                case "M/C":
                    ccType = __CARDMASK_MASTERCARD;
                    break;
                case "VISA":
                    ccType = __CARDMASK_VISA;
                    break;
                case "CASH":
                    ccType = __CARDMASK_CASH;
                    break;
                default:
                    ccType = __CARDMASK_VISA;
                    break;
            }

            if (_TablePayLog >= 1) RaiseAnnounceLogging(AbstractPOS.LogType.CommLog, string.Format("Template {0}", ccType));

            string first6Digits = ccType.Substring(0, 6);

            if (maskBin)
            {
                ret = string.Format("{0}{1}{2}", strFirst6Digits, string.Empty.PadLeft(MaskPadLen, 'x'), last4Digits);
            }
            else
            {
                ret = string.Format("{0}{1}{2}", first6Digits, string.Empty.PadLeft(MaskPadLen, 'x'), last4Digits);
            }

            return ret;

        }

        /// <summary>
        /// Pre-increments the shared counter, so the first id in a process is 1. Every call uses up
        /// a number, even when the request it names is never written.
        /// </summary>
        private int GetRequestId()
        {
            return __REQUESTID = __REQUESTID + 1;
        }

        // A POSitouch auth code containing a space will be accepted but not returned, so fix it here.
        private string GetPOSitouchSafeString(string authCode)
        {
            // For example, "AB 123" becomes "AB_123". Only the space character is replaced; tabs
            // and other characters pass through.
            return authCode.Replace(" ", "_");
        }

        /// <summary>
        /// Turns an order-update reply into a POSResponse. Code 0 leaves ErrorCode unset. Code 1 is
        /// mapped to the "table not found" result. Any other code, including -1 for a missing
        /// ResponseCode, is an unspecified error.
        /// </summary>
        private POSResponse ParseCheckPaymentResponse(POSRequest request, object posResponseData)
        {
            // The cast of posResponseData to string happens inside the try, so a non-string reply
            // ends as ERROR_UNSPECIFIED. Parse errors inside OrderConfirmation are swallowed and
            // leave ResponseCode at -1, which takes the default branch.
            POSResponse ret = new POSResponse();
            try
            {
                OrderConfirmation confirm = new OrderConfirmation((string)posResponseData);
                switch (confirm.Transaction.ResponseCode)
                {
                    case 0: //  Transaction was successful.
                        break;

                    case 1: //  Table is busy.
                        ret.ErrorCode = ResultCodes.ERROR_TABLENOTFOUND;
                        break;

                    // ErrorMessage takes the text GetResponseText maps from the code; for example,
                    // 17 gives the message about payment totals not matching the check amount.
                    default:
                        ret.ErrorCode = ResultCodes.ERROR_UNSPECIFIED;
                        ret.ErrorMessage = confirm.ResponseText;
                        break;
                }
            }
            catch (Exception ex)
            {
                RaiseAnnounceLogging(AbstractPOS.LogType.ErrorLog, "POS_POSitouch.ParseCheckPaymentResponse: Exception => " + ex.ToString());
                ret.ErrorCode = ResultCodes.ERROR_UNSPECIFIED;
            }

            return ret;
        }

        /// <summary>
        /// Turns an open-checks reply into a POSResponse with one POSTable per table number, each
        /// holding a POSCheck for every unpaid check that passes the filters. Amounts are in cents,
        /// and a check's amount becomes what is still owed: the total, plus any unpaid expected
        /// gratuity when PFAMajorVer is 0, less every authorization amount. When no unpaid check
        /// exists, the error code reflects the filter in force: check first, then table, then none.
        /// </summary>
        private POSResponse ParseCheckQueryResponse(POSRequest request, object posResponseData)
        {
            POSResponse ret = new POSResponse() { SupportsTipOnlyPayments = true };
            // A non-string posResponseData throws here, outside the try below, and is caught by
            // ParseResponse instead; malformed XML just gives an empty Checks list.
            POSitouchOpenCheckQueryResponse response = new POSitouchOpenCheckQueryResponse((string)posResponseData);
            bool bTableAlreadyInList;
            POSTable poT;
            POSCheck poc;

            try
            {
                // Paid checks are dropped before any filtering. If unpaid checks exist but the
                // filters exclude them all, the result has no tables and no error code, unlike the
                // else branch below.
                if (response.Checks.Count > 0 && response.Checks.Any(x => !x.PaidInFull))
                {
                    // The server filter reads _request and applies to any non-blank value,
                    // including "0". The check and table filters read the request parameter and
                    // treat blank or "0" as no filter.
                    foreach (Check nativeCheck in response.Checks.Where(x => !x.PaidInFull))
                    {
                        //skip if we have specific servers and this check is not for one of those
                        if (!string.IsNullOrWhiteSpace(_request.Server) && !nativeCheck.CheckHeader.ServerNumber.Equals(_request.Server))
                        {
                            if (_TablePayLog >= 1) RaiseAnnounceLogging(AbstractPOS.LogType.CommLog, "POS_POSitouch.ParseCheckQueryResponse: Skipping check owned by other server");
                            continue;
                        }

                        //skip if we have a specific check requested, and this is not it
                        if (!string.IsNullOrWhiteSpace(request.Check) && request.Check != "0")
                            if (nativeCheck.CheckHeader.CheckNumber.ToString() != request.Check)
                            {
                                if (_TablePayLog >= 1) RaiseAnnounceLogging(AbstractPOS.LogType.CommLog, "POS_POSitouch.ParseCheckQueryResponse: Skipping check, not # requested");
                                continue;
                            }

                        //skip if we have a specific table requested, and this is not it
                        if (!string.IsNullOrWhiteSpace(request.Table) && request.Table != "0")
                            if (nativeCheck.CheckHeader.TableNumber.ToString() != request.Table)
                            {
                                if (_TablePayLog >= 1) RaiseAnnounceLogging(AbstractPOS.LogType.CommLog, "POS_POSitouch.ParseCheckQueryResponse: Skipping Table, not # requested");
                                continue;
                            }

                        // bTableAlreadyInList decides at the end of this pass whether poT still
                        // has to be added to ret.Tables.
                        bTableAlreadyInList = true;
                        poT = null;

                        // Checks with the same table number are gathered under one POSTable. The
                        // lookup compares tableNumber strings, so a table seen earlier in this
                        // reply is reused rather than duplicated.
                        poT = ret.Tables.Find(x => x.tableNumber == nativeCheck.CheckHeader.TableNumber.ToString());
                        if (poT == null)
                        {
                            bTableAlreadyInList = false;
                            poT = new POSTable();
                            poT.tableName = nativeCheck.CheckHeader.TableNumber.ToString();
                        }
                        poT.tableNumber = nativeCheck.CheckHeader.TableNumber.ToString();

                        // After the loop, TableNumber holds the table of the last check that
                        // passed the filters.
                        ret.TableNumber = nativeCheck.CheckHeader.TableNumber.ToString();

                        // Each native check gets its own POSCheck, so two checks on one table
                        // become two entries in that table's list.
                        poc = new POSCheck();

                        foreach (CreditCardAuth creditCardAuth in nativeCheck.CreditCardAuthorizations)
                        {
                            // Each authorization becomes a payment in cents, and spaces in its
                            // approval code become underscores. Convert.ToInt32 rounds half-cent
                            // values to the nearest even integer, so 12.345 becomes 1234.
                            poc.CheckPayments.Add(new POSCheckPayment() { Amount = Convert.ToInt32(creditCardAuth.Amount * 100), AuthCode = GetPOSitouchSafeString(creditCardAuth.ApprovalCode), ReferenceNumber = creditCardAuth.ReferenceNumber, Tip = Convert.ToInt32(creditCardAuth.Gratuity * 100) });
                        }

                        poc.server = nativeCheck.CheckHeader.ServerNumber.ToString();
                        // CheckTotal 45.67 becomes 4567; the value is reduced by authorizations
                        // and may gain gratuity further down.
                        poc.amount = Convert.ToInt32(nativeCheck.CheckHeader.CheckTotal * 100);
                        // POSitouch 'Tax' doesn't mean the same thing as what we are calling PT tax
                        poc.taxAmount = Convert.ToInt32((nativeCheck.CheckHeader.Tax1 + nativeCheck.CheckHeader.Tax2 + nativeCheck.CheckHeader.Tax3) * 100);
                        poc.number = nativeCheck.CheckHeader.CheckNumber.ToString();
                        poc.tableLabel = nativeCheck.CheckHeader.TableNumber;
                        poc.tableNumber = nativeCheck.CheckHeader.TableNumber;

                        // Only authorization tips count toward an expected gratuity. With 8.00
                        // expected and tips of 300 cents, 500 cents remain; this becomes the
                        // mandatory tipAmount. At 800 cents or more in tips nothing is set.
                        if (nativeCheck.CheckHeader.ExpectedGratuityAmount > 0)
                        {
                            if (_TablePayLog >= 1)
                            {
                                RaiseAnnounceLogging(AbstractPOS.LogType.CommLog, string.Format("POS_POSitouch.ParseCheckQueryResponse: Table has expected gratuity of {0}",
                                    nativeCheck.CheckHeader.ExpectedGratuityAmount));
                                RaiseAnnounceLogging(AbstractPOS.LogType.CommLog, string.Format("POS_POSitouch.ParseCheckQueryResponse: Gratuity Payments made => {0}",
                                    poc.CheckPayments.Sum(p => p.Tip)));
                            }

                            // Tips are summed in cents while the expected amount is in currency,
                            // hence the multiplication by 100 on that side of the comparison.
                            if (poc.CheckPayments.Sum(p => p.Tip) < nativeCheck.CheckHeader.ExpectedGratuityAmount * 100)
                            {
                                int remGratuity = Convert.ToInt32(nativeCheck.CheckHeader.ExpectedGratuityAmount * 100) - poc.CheckPayments.Sum(p => p.Tip);

                                if (_TablePayLog >= 1) RaiseAnnounceLogging(AbstractPOS.LogType.CommLog,
                                    string.Format("POS_POSitouch.ParseCheckQueryResponse: Remaining required gratuity => {0}",
                                    remGratuity));

                                poc.tipAmount = remGratuity;
                                poc.tipMandatory = true;

                                // When PFAMajorVer is 0 the remaining gratuity is added to the
                                // amount owed. With CheckTotal 50.00 and 500 cents remaining, the
                                // amount goes from 5000 to 5500 before authorizations are
                                // subtracted.
                                if (request.PFAMajorVer == 0)
                                {
                                    if (_TablePayLog >= 1) RaiseAnnounceLogging(AbstractPOS.LogType.CommLog,
                                        string.Format("POS_POSitouch.ParseCheckQueryResponse: PFA version {0} does not support included gratuity, adding to total",
                                        request.PFAMajorVer));
                                    poc.amount += remGratuity;
                                }
                            }
                        }
                        // Subtracting each authorization amount leaves the balance owed.
                        // Continuing the example, one 20.00 authorization brings 5500 down to
                        // 3500; tips are not subtracted, since only Amount is taken.
                        foreach (CreditCardAuth creditCardAuth in nativeCheck.CreditCardAuthorizations)
                        {
                            poc.amount -= Convert.ToInt32(creditCardAuth.Amount * 100);
                        }

                        poT.checks.Add(poc);
                        // The table's server is overwritten for each added check, so it ends as
                        // the server of the last check placed on that table.
                        poT.server = nativeCheck.CheckHeader.ServerNumber.ToString();
                        if (poT != null)
                        {
                            // The check's tableNumber is set again from the table entry, which
                            // holds the same string as CheckHeader.TableNumber.
                            poc.tableNumber = poT.tableNumber;
                        }
                        if (bTableAlreadyInList == false)
                        {
                            if (_TablePayLog >= 1) RaiseAnnounceLogging(AbstractPOS.LogType.CommLog, "POS_POSitouch.ParseCheckQueryResponse: Table not in list, adding");
                            ret.Tables.Add(poT);
                        }
                        else
                        {
                            if (_TablePayLog >= 1) RaiseAnnounceLogging(AbstractPOS.LogType.CommLog, "POS_POSitouch.ParseCheckQueryResponse: Table already in list");
                        }
                    }
                }
                else
                {
                    if (_TablePayLog >= 1) RaiseAnnounceLogging(AbstractPOS.LogType.CommLog, "POS_POSitouch.ParseCheckQueryResponse: no valid checks found");

                    // The order of tests decides the code: a specific check wins over a specific
                    // table, and with neither set the result is the no-checks-for-server code.
                    // Both tests read _request.
                    if (!string.IsNullOrWhiteSpace(_request.Check) && !_request.Check.Equals("0"))
                    {
                        ret.ErrorCode = ResultCodes.ERROR_CHECKNOTFOUND;
                    }
                    else if (!string.IsNullOrWhiteSpace(_request.Table) && !_request.Table.Equals("0"))
                    {
                        ret.ErrorCode = ResultCodes.ERROR_TABLENOTFOUND;
                    }
                    else
                    {
                        ret.ErrorCode = ResultCodes.ERROR_NOCHECKSFORSERVER;
                    }
                }
            }
            catch (Exception ex)
            {
                RaiseAnnounceLogging(AbstractPOS.LogType.ErrorLog, "Exception parsing Check Query response => " + ex.ToString());
                // Any exception while building the tables discards what was built and returns the
                // generic fail message; the summary log below still runs and counts the tables of
                // that message.
                ret = POSResponse.GetFailMessage();
                ret.ErrorMessage = "System Error";
            }

            if (_TablePayLog >= 1) RaiseAnnounceLogging(AbstractPOS.LogType.CommLog, string.Format("Parsing complete, returning {0} tables, {1} check(s)", ret.Tables.Count, ret.Tables.Sum(t => t.checks.Count)));

            return ret;
        }

        /// <summary>
        /// Dispatches on the transaction code: Query goes to ParseCheckQueryResponse and
        /// PostPaymentToPOS to ParseCheckPaymentResponse. Any other code returns a new POSResponse
        /// with nothing set. SendRequestToPOS calls it only with a non-blank reply.
        /// </summary>
        protected override POSResponse ParseResponse(POSRequest request, object posResponseData)
        {
            POSResponse ret = new POSResponse();

            switch (request.TransactionCode)
            {
                case POSRequest.TransactionCodes.Query:
                    try
                    {
                        ret = ParseCheckQueryResponse(request, posResponseData);
                    }
                    catch (Exception ex)
                    {
                        // These catches cover exceptions that escape the parsers' own handling,
                        // such as the cast outside ParseCheckQueryResponse's try; the partly
                        // filled result is replaced by a blank one with the error code.
                        RaiseAnnounceLogging(AbstractPOS.LogType.ErrorLog, "POS_POSitouch.ParseResponse: Exception (Query) => " + ex.ToString());
                        ret.ErrorCode = ResultCodes.ERROR_UNSPECIFIED;
                    }
                    break;

                case POSRequest.TransactionCodes.PostPaymentToPOS:
                    try
                    {
                        ret = ParseCheckPaymentResponse(request, posResponseData);
                    }
                    catch (Exception ex)
                    {
                        RaiseAnnounceLogging(AbstractPOS.LogType.ErrorLog, "POS_POSitouch.ParseResponse: Exception (PostPaymentToPOS) => " + ex.ToString());
                        ret.ErrorCode = ResultCodes.ERROR_UNSPECIFIED;
                    }
                    break;
            }

            return ret;
        }

        /// <summary>
        /// Builds the request object for a POSRequest. The five query codes give an open-checks
        /// request filtered by server, table and check. PostPaymentToPOS gives a Function 3 order
        /// update carrying one CreditCardAuth. Any other code returns null, which SendRequestToPOS
        /// dereferences and reports through its general catch. ResponseFileId is still 0 here,
        /// because the caller assigns it afterwards.
        /// </summary>
        protected override object POSRequestToNativeFormat(POSRequest request)
        {
            POSitouchRequest ret = null;

            switch (request.TransactionCode)
            {
                case POSRequest.TransactionCodes.ChecksByCheckNo:
                case POSRequest.TransactionCodes.ChecksByServerNo:
                case POSRequest.TransactionCodes.ChecksByTable:
                case POSRequest.TransactionCodes.TablesByCashier:
                case POSRequest.TransactionCodes.Query:
                    ret = new POSitouchOpenCheckQueryRequest();
                    POSitouchOpenCheckQueryRequest cI = (POSitouchOpenCheckQueryRequest)ret;
                    // Values are copied as given. POSitouchOpenCheckQueryRequest writes only
                    // non-blank fields, so a null or empty server, table or check is left out of
                    // the request.
                    cI.ServerNumber = request.Server;
                    cI.TableNumber = request.Table;
                    cI.CheckNumber = request.Check;
                    break;

                case POSRequest.TransactionCodes.PostPaymentToPOS:
                    ret = new POSitouchOrderUpdateRequest();
                    POSitouchOrderUpdateRequest cP = (POSitouchOrderUpdateRequest)ret;

                    decimal approvedAmount = default(decimal);
                    decimal tip = default(decimal);
                    decimal surcharge = default(decimal);
                    decimal cashBack = default(decimal);
                    // Amounts arrive as text in cents and are parsed with the invariant culture.
                    // Text that does not parse leaves 0, because TryParse writes 0 on failure.
                    decimal.TryParse(request.PaymentResponse.ApprovedAmount, NumberStyles.Any, CultureInfo.InvariantCulture, out approvedAmount);
                    decimal.TryParse(request.PaymentResponse.Tip, NumberStyles.Any, CultureInfo.InvariantCulture, out tip);
                    decimal.TryParse(request.PaymentResponse.Surcharge, NumberStyles.Any, CultureInfo.InvariantCulture, out surcharge);
                    decimal.TryParse(request.PaymentResponse.CashBack, NumberStyles.Any, CultureInfo.InvariantCulture, out cashBack);

                    // Dividing by 100 turns cents into currency: 1250 becomes 12.50 and a tip of
                    // 200 becomes 2.00. Skipping the division for zero does not change the result.
                    if (approvedAmount != decimal.Zero)
                        approvedAmount /= 100;
                    if (tip != decimal.Zero)
                        tip /= 100;

                    cP.UpdateOrder.CheckNumber = request.Check;
                    cP.UpdateOrder.ErrorLevel = "2"; //Return Error if Check # Not Found
                    cP.UpdateOrder.Function = "3"; // Void Authorization/Post Payment
                    cP.UpdateOrder.GuestCheckCopies = 0; // Do Not Print Customer Receipt
                    // ResponseFileId is still 0 here, so this reference is "0" until
                    // SendRequestToPOS overwrites it with the real id before serializing.
                    cP.UpdateOrder.ReferenceNumber = cP.ResponseFileId.ToString();
                    cP.UpdateOrder.Check.CheckHeader.ServerNumber = request.Server;
                    // The amount and tip are written by CreditCardAuth with two decimals in the
                    // invariant culture, for example 12.50 and 2.00.
                    cP.UpdateOrder.CreditCardAuth.Amount = Convert.ToDecimal(approvedAmount);
                    cP.UpdateOrder.CreditCardAuth.ApprovalCode = GetPOSitouchSafeString(request.PaymentResponse.AuthCode);
                    cP.UpdateOrder.CreditCardAuth.CardHolderName = GetPOSitouchSafeString(request.PaymentResponse.CustomerName);
                    // Debit is flagged only when CardTypePT is exactly "DEBIT". The masked card
                    // number below is chosen from CardType, a different field from CardTypePT.
                    cP.UpdateOrder.CreditCardAuth.Debit = string.Equals(request.PaymentResponse.CardTypePT, "DEBIT");
                    cP.UpdateOrder.CreditCardAuth.ExpirationDate = "xxxx";
                    cP.UpdateOrder.CreditCardAuth.Gratuity = Convert.ToDecimal(tip);
                    cP.UpdateOrder.CreditCardAuth.SlipCopies = 0; //Do Not Print Slip
                    // CloseTableIfPaidInFull later reads this stored number back and maps its
                    // first six characters to a card type code.
                    cP.UpdateOrder.CreditCardAuth.CardNumber = GetPositouchCardNumber(request.PaymentResponse.CardNumber, request.PaymentResponse.CardType);


                    // Gift cards: the tip also goes in AdditionalTip/GCRemainingBalance
                    if (request.PaymentResponse.CardTypePT.Equals("GIFT"))
                    {
                        cP.UpdateOrder.CreditCardAuth.AdditionalTip = cP.UpdateOrder.CreditCardAuth.Gratuity;
                        cP.UpdateOrder.CreditCardAuth.GCRemainingBalance = cP.UpdateOrder.CreditCardAuth.Gratuity;
                    }

                    // For cash, the auth code also serves as the reference. For other tenders the
                    // reference is the first non-blank of TermRefNo, TransactionReferenceNumber
                    // and InvoiceNo, with the auth code as the last resort and its spaces
                    // replaced.
                    if (request.PaymentResponse.CardTypePT.Equals("CASH"))
                    {
                        // Put AuthCode here, too, just to keep it consistent
                        cP.UpdateOrder.CreditCardAuth.ReferenceNumber = GetPOSitouchSafeString(request.PaymentResponse.AuthCode);
                    }
                    else
                    {
                        if (!string.IsNullOrWhiteSpace(request.PaymentResponse.TermRefNo))
                        {
                            cP.UpdateOrder.CreditCardAuth.ReferenceNumber = request.PaymentResponse.TermRefNo;
                        }
                        else if (!string.IsNullOrWhiteSpace(request.PaymentResponse.TransactionReferenceNumber))
                        {
                            cP.UpdateOrder.CreditCardAuth.ReferenceNumber = request.PaymentResponse.TransactionReferenceNumber;
                        }
                        else if (!string.IsNullOrWhiteSpace(request.PaymentResponse.InvoiceNo))
                        {
                            cP.UpdateOrder.CreditCardAuth.ReferenceNumber = request.PaymentResponse.InvoiceNo;
                        }
                        else
                        {
                            cP.UpdateOrder.CreditCardAuth.ReferenceNumber = GetPOSitouchSafeString(request.PaymentResponse.AuthCode);
                        }
                    }
                    break;
            }

            return ret;
        }

        /// <summary>
        /// Runs one full exchange: builds the native request, assigns it a new id, picks the folder
        /// pair and file names by transaction code, writes the request, waits for the reply, then
        /// parses it. A write failure or timeout gives ERROR_COMMUNICATION. A blank reply after a
        /// true result gives the generic fail message. Exceptions are logged with the request and
        /// reply text, added to Exceptions, and mapped to a communication or unspecified error.
        /// </summary>
        protected override POSResponse SendRequestToPOS(POSRequest request)
        {
            try
            {
                POSitouchRequest iReq = (POSitouchRequest)POSRequestToNativeFormat(request);
                iReq.ResponseFileId = GetRequestId();
                // Only PostPaymentToPOS uses the order folders and the OUTP search; every query
                // code uses the open-checks folders and the fixed OC reply name.
                bool isOrderUpdate = request.TransactionCode == POSRequest.TransactionCodes.PostPaymentToPOS;
                string reqFileName = request.TransactionCode == POSRequest.TransactionCodes.PostPaymentToPOS ? __ORDERUPDATEREQUESTFILENAME : __OPENCHECKSREQUESTFILENAME;
                string respFileName = request.TransactionCode == POSRequest.TransactionCodes.PostPaymentToPOS ? __ORDERUPDATERESPONSEFILENAME : __OPENCHECKSRESPONSEFILENAME;
                string reqFileBase = request.TransactionCode == POSRequest.TransactionCodes.PostPaymentToPOS ? OrderRequestPath : OpenChecksRequestPath;
                string respFileBase = request.TransactionCode == POSRequest.TransactionCodes.PostPaymentToPOS ? OrderResponsePath : OpenChecksResponsePath;

                // With id 7, a payment post is written as ORDER000007.XML in OrderRequestPath and
                // its reply is searched for as OUTP*.XML in OrderResponsePath. A query is written
                // as REQ_000007.XML and waits for OC000007.XML.
                string fileId = iReq.ResponseFileId.ToString().PadLeft(6, '0');
                string reqFileName2 = string.Format(reqFileName, fileId);
                string respFileName2 = string.Format(respFileName, fileId);
                string reqFileNameAndPath = Path.Combine(reqFileBase, reqFileName2);
                string respFileNameAndPath = Path.Combine(respFileBase, respFileName2);

                // For a payment post, the reference set by POSRequestToNativeFormat was made while
                // the id was 0. It is replaced with the real id before serializing, and the same
                // id text is passed to the wait, which accepts only a confirmation echoing it.
                if (iReq is POSitouchOpenCheckQueryRequest)
                {
                    NativeRequest = ((POSitouchOpenCheckQueryRequest)iReq).Xml;

                    if (_TablePayLog >= 1) RaiseAnnounceLogging(AbstractPOS.LogType.CommLog, string.Format("POS_POSitouch.SendRequestToPOS: POSitouch Check Query Request => {0}", NativeRequest));
                }
                else
                {
                    ((POSitouchOrderUpdateRequest)iReq).UpdateOrder.ReferenceNumber = iReq.ResponseFileId.ToString();
                    NativeRequest = ((POSitouchOrderUpdateRequest)iReq).Xml;

                    if (_TablePayLog >= 1) RaiseAnnounceLogging(AbstractPOS.LogType.CommLog, string.Format("POS_POSitouch.SendRequestToPOS: POSitouch Post Payment Request => {0}", NativeRequest));
                }

                // Blanking the reply is what lets the polling loop start; a leftover reply from an
                // earlier exchange on this instance would otherwise be returned immediately.
                NativeResponse = string.Empty;

                // For order updates, the request's check number and the id text are what a
                // confirmation must carry to be accepted.
                if (DropXmlFileForResponse(request.Check, reqFileNameAndPath, respFileNameAndPath, isOrderUpdate, iReq.ResponseFileId.ToString()))
                {
                    if (!string.IsNullOrWhiteSpace(NativeResponse))
                    {
                        return ParseResponse(request, NativeResponse);
                    }
                    return POSResponse.GetFailMessage();
                }
                else
                {
                    if (_TablePayLog >= 1) RaiseAnnounceLogging(AbstractPOS.LogType.ErrorLog, "POS_POSitouch.SendRequestToPOS: Failed to write request file");
                    POSResponse ret = new POSResponse();
                    ret.ErrorCode = ResultCodes.ERROR_COMMUNICATION;
                    ret.ErrorMessage = "Unable to communicate with POS";
                    return ret;
                }
            }
            catch (IOException ex)
            {
                // IOException and SocketException both map to ERROR_COMMUNICATION, with the
                // request and any reply text logged alongside the exception.
                RaiseAnnounceLogging(AbstractPOS.LogType.ErrorLog, "POS_POSitouch.SendRequestToPOS: Connection Exception " + ex.ToString());
                Exceptions.Add(ex);
                LogNativeRequestResponse(ex, NativeRequest, NativeResponse);
                POSResponse ret = new POSResponse();
                ret.ErrorCode = ResultCodes.ERROR_COMMUNICATION;
                ret.ErrorMessage = "Unable to communicate with POS";
                return ret;
            }
            catch (SocketException ex)
            {
                RaiseAnnounceLogging(AbstractPOS.LogType.ErrorLog, "POS_POSitouch.SendRequestToPOS: Connection Exception " + ex.ToString());
                Exceptions.Add(ex);
                LogNativeRequestResponse(ex, NativeRequest, NativeResponse);
                POSResponse ret = new POSResponse();
                ret.ErrorCode = ResultCodes.ERROR_COMMUNICATION;
                ret.ErrorMessage = "Unable to communicate with POS";
                return ret;
            }
            catch (Exception ex)
            {
                // Anything else, including a null returned by POSRequestToNativeFormat, maps to
                // ERROR_UNSPECIFIED.
                RaiseAnnounceLogging(AbstractPOS.LogType.ErrorLog, "POS_POSitouch.SendRequestToPOS: Exception " + ex.ToString());
                Exceptions.Add(ex);
                LogNativeRequestResponse(ex, NativeRequest, NativeResponse);
                POSResponse ret = new POSResponse();
                ret.ErrorCode = ResultCodes.ERROR_UNSPECIFIED;
                ret.ErrorMessage = "Unknown error encountered";
                return ret;
            }
        }

        /// <summary>
        /// Writes only when _TablePayLog is 1 or more, whereas the error lines in
        /// SendRequestToPOS's catches are always logged.
        /// </summary>
        private void LogNativeRequestResponse(Exception ex, string nativeRequest, string nativeResponse)
        {
            if (_TablePayLog >= 1) RaiseAnnounceLogging(LogType.ErrorLog, string.Format("POS_POSitouch.LogNativeRequestResponse: Exception {0}\r\nREQUEST => {1}\r\nRESPONSE => {2}", ex.Message, nativeRequest, nativeResponse));
        }

        /// <summary>
        /// Writes NativeRequest as the request file and polls for up to 15 seconds until
        /// NativeResponse is filled from a reply file. In query mode the reply is the fixed file
        /// named by responseFileNameAndPath. In order-update mode every file matching that wildcard
        /// is read, and only an OrderConfirmation with the given check number and reference is
        /// taken. Returns false when the request cannot be written or nothing arrived before the
        /// deadline; the reply file taken is deleted.
        /// </summary>
        private bool DropXmlFileForResponse(string checkNumber, string dropFileNameAndPath, string responseFileNameAndPath, bool isOrderUpdate, string referenceNumber = "")
        {
            DateTime dtStartRequest = default(DateTime);
            DateTime dtTimeOut = default(DateTime);
            // readAttempts stays -1 until a reply file is read; each read resets it to 20 before
            // any retries.
            int readAttempts = -1;

            #region Cleanup any existing response files that match ours

            // A reply left from an earlier run under the same name would be read as this request's
            // answer, so it is deleted first. In order-update mode the path contains a wildcard,
            // File.Exists returns false, and nothing is deleted.
            if (File.Exists(responseFileNameAndPath))
            {
                if (_TablePayLog >= 1) RaiseAnnounceLogging(AbstractPOS.LogType.CommLog, string.Format("POS_POSitouch.DropXmlFileForResponse: WARNING!  Expected Response File ({0}) already exists!", responseFileNameAndPath));
                try
                {
                    FileInfo fi = new FileInfo(responseFileNameAndPath);
                    if (_TablePayLog >= 1) RaiseAnnounceLogging(AbstractPOS.LogType.CommLog, string.Format("POS_POSitouch.DropXmlFileForResponse: Existing Response File last written {0}", fi.LastWriteTime.ToString("yyyy-MM-dd HH:mm:ss")));
                    fi.Delete();
                    if (_TablePayLog >= 1) RaiseAnnounceLogging(AbstractPOS.LogType.CommLog, string.Format("POS_POSitouch.DropXmlFileForResponse: Existing Response File deleted ({0})", responseFileNameAndPath));
                }
                catch (Exception)
                {
                    RaiseAnnounceLogging(AbstractPOS.LogType.CommLog, string.Format("POS_POSitouch.DropXmlFileForResponse: Exception while inspecting/deleting existing Response file ({0})", responseFileNameAndPath));
                }
            }
            #endregion

            #region Write Order Request XML file
            try
            {
                // The request is written to a GUID-named temporary file in the same folder and
                // then moved to its final name, so a file with that name appears only once fully
                // written. File.Move throws if the target already exists, which ends the method
                // with false.
                string x = Path.GetDirectoryName(dropFileNameAndPath);
                string tempFileName = string.Format("{0}.renvolia-drop", Guid.NewGuid());
                string tempFileNameAndPath = Path.Combine(x, tempFileName);

                if (_TablePayLog >= 1)
                {
                    RaiseAnnounceLogging(AbstractPOS.LogType.CommLog, string.Format("POS_POSitouch.DropXmlFileForResponse: Writing request (temp: {0}, file: {1}) => ", tempFileNameAndPath, dropFileNameAndPath) + NativeRequest);
                }

                File.WriteAllText(tempFileNameAndPath, NativeRequest);
                File.Move(tempFileNameAndPath, dropFileNameAndPath);
            }
            catch (Exception ex)
            {
                RaiseAnnounceLogging(AbstractPOS.LogType.ErrorLog, "POS_POSitouch.DropXmlFileForResponse: Exception writing request => " + ex.Message);
                return false;
            }
            #endregion

            #region Monitor for and read response file

            // The deadline is checked only between passes, so read retries within one pass, up to
            // about five seconds each, can carry the wait past 15 seconds.
            dtStartRequest = DateTime.Now;

            //timeout after 15 secs
            dtTimeOut = dtStartRequest.AddSeconds(15);

            // POS requests generate XML response files using a sequentially increasing number in the filename.
            // If we are waiting for the response file but it comes in too late, a subsequent response file 
            // may be confused as the proper response.  i.e. rather than get "REQ_000002.xml" you get "REQ_000048.xml"

            if (isOrderUpdate)
            {
                // Loops until a matching reply is stored or the deadline passes, rescanning the
                // folder on every pass with a 50 ms pause.
                while (string.IsNullOrWhiteSpace(NativeResponse) && DateTime.Now < dtTimeOut)
                {
                    #region Some responses are OrderResponse\OUTP*.xml, so we have to search multiple files

                    // Directory.GetFiles applies the OUTP*.XML pattern in the response folder; the
                    // asterisk test skips any returned name that still contains the wildcard
                    // character.
                    foreach (string f in Directory.GetFiles(Path.GetDirectoryName(responseFileNameAndPath), Path.GetFileName(responseFileNameAndPath)))
                    {
                        if (f.Contains("*"))
                        {
                            continue;
                        }

                        try
                        {
                            if (_TablePayLog >= 1) RaiseAnnounceLogging(LogType.CommLog, string.Format("POS_POSitouch.DropXmlFileForResponse (OrderUpdate): Found order update response file ({0})...", f));

                            string tryRead = string.Empty;
                            // A read that throws is retried up to 20 times, 250 ms apart. A
                            // successful read leaves readAttempts at 20, so the exhausted message
                            // below appears only after every retry failed.
                            readAttempts = 20;
                            do
                            {
                                try
                                {
                                    tryRead = File.ReadAllText(f);
                                    break;
                                }
                                catch (Exception ex)
                                {
                                    RaiseAnnounceLogging(LogType.CommLog, string.Format("POS_POSitouch.DropXmlFileForResponse (OrderUpdate): Exception => {0} ({1})... {2} retries remaining", ex.Message, f, readAttempts));
                                    if (readAttempts > 0)
                                    {
                                        readAttempts--;
                                        Thread.Sleep(250);
                                    }
                                }
                            } while (readAttempts > 0);
                            // A file that could not be read leaves tryRead empty, so the
                            // OrderConfirmation test below fails and the file is tried again on
                            // the next pass.
                            if (string.IsNullOrWhiteSpace(tryRead) && readAttempts == 0)
                            {
                                RaiseAnnounceLogging(LogType.CommLog, string.Format("POS_POSitouch.DropXmlFileForResponse (OrderUpdate): No response, read retries exhausted ({0})", f));
                            }

                            // Files without the confirmation text, or with a different check or
                            // reference, are left in place for whichever exchange they belong to;
                            // only the accepted file is deleted.
                            if (tryRead.Contains("OrderConfirmation"))
                            {
                                OrderConfirmation oc = new OrderConfirmation(tryRead);

                                // Both tests are exact string matches: check "42" does not match
                                // "042", and the reference must equal the id text, for example
                                // "57".
                                if (oc.Transaction.CheckNumber.Equals(checkNumber) && oc.Transaction.ReferenceNumber.Equals(referenceNumber))
                                {
                                    if (_TablePayLog >= 1) RaiseAnnounceLogging(LogType.ErrorLog, string.Format("POS_POSitouch.DropXmlFileForResponse (OrderUpdate): Found expected order update response for {0}", checkNumber));

                                    // Storing the text ends the outer loop at its next test, and
                                    // the break below leaves the file scan immediately.
                                    NativeResponse = tryRead;
                                    try
                                    {
                                        File.Delete(f);
                                        if (_TablePayLog >= 1) RaiseAnnounceLogging(LogType.ErrorLog, string.Format("POS_POSitouch.DropXmlFileForResponse (OrderUpdate): Successfully deleted order update response file ({0})", f));
                                    }
                                    catch (Exception ex)
                                    {
                                        RaiseAnnounceLogging(LogType.ErrorLog, string.Format("POS_POSitouch.DropXmlFileForResponse (OrderUpdate): Unable to delete order update response file ({0}) Exception => ", f) + ex.ToString());
                                    }
                                    break;
                                }
                                else
                                {
                                    if (_TablePayLog >= 1) RaiseAnnounceLogging(LogType.ErrorLog, string.Format("POS_POSitouch.DropXmlFileForResponse (OrderUpdate): Found unexpected order update response, found {0} (check {1}, ref {2})", checkNumber, oc.Transaction.CheckNumber, oc.Transaction.ReferenceNumber));
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            RaiseAnnounceLogging(LogType.ErrorLog, string.Format("POS_POSitouch.DropXmlFileForResponse (OrderUpdate): Unable to read order update response file ({0}) Exception => ", f) + ex.ToString());
                        }
                    }
                    // The 50 ms pause keeps the folder scan from spinning while no matching
                    // confirmation has arrived.
                    Thread.Sleep(50);
                    #endregion
                }
            }
            else
            {
                while (string.IsNullOrWhiteSpace(NativeResponse) && DateTime.Now < dtTimeOut)
                {
                    // Query mode waits for one fixed file name. Once the file appears it is read,
                    // stored and deleted even if its text is blank, and a blank read keeps the
                    // loop polling until the deadline.
                    if (File.Exists(responseFileNameAndPath))
                    {
                        if (_TablePayLog >= 1) RaiseAnnounceLogging(LogType.CommLog, string.Format("POS_POSitouch.DropXmlFileForResponse (Query): Found query response file ({0})", responseFileNameAndPath));
                        try
                        {
                            string tryRead = string.Empty;
                            readAttempts = 20;
                            do
                            {
                                try
                                {
                                    tryRead = File.ReadAllText(responseFileNameAndPath);
                                    break;
                                }
                                catch (Exception ex)
                                {
                                    RaiseAnnounceLogging(LogType.CommLog, string.Format("POS_POSitouch.DropXmlFileForResponse (Query): Exception => {0} ({1})... {2} retries remaining", ex.Message, responseFileNameAndPath, readAttempts));
                                    if (readAttempts > 0)
                                    {
                                        readAttempts--;
                                        Thread.Sleep(250);
                                    }
                                }
                            } while (readAttempts > 0);
                            if (string.IsNullOrWhiteSpace(tryRead) && readAttempts == 0)
                            {
                                RaiseAnnounceLogging(LogType.CommLog, string.Format("POS_POSitouch.DropXmlFileForResponse (Query): No response, read retries exhausted ({0})", responseFileNameAndPath));
                            }

                            // A blank result still deletes the file, so a reply that failed every
                            // read attempt is lost, and the wait continues until the deadline.
                            NativeResponse = tryRead;
                            try
                            {
                                File.Delete(responseFileNameAndPath);
                                if (_TablePayLog >= 1) RaiseAnnounceLogging(LogType.ErrorLog, string.Format("POS_POSitouch.DropXmlFileForResponse (Query): Successfully deleted query response file ({0})", responseFileNameAndPath));
                            }
                            catch (Exception ex)
                            {
                                RaiseAnnounceLogging(LogType.ErrorLog, string.Format("POS_POSitouch.DropXmlFileForResponse (Query): EXCEPTION deleting query response file ({0}) Exception => ", responseFileNameAndPath) + ex.ToString());
                            }
                        }
                        catch (Exception ex)
                        {
                            RaiseAnnounceLogging(LogType.ErrorLog, string.Format("POS_POSitouch.DropXmlFileForResponse (Query): EXCEPTION reading query response file ({0}) Exception => ", responseFileNameAndPath) + ex.ToString());
                        }
                    }
                    // The 10 ms pause keeps the query loop from spinning while the reply file has
                    // not appeared.
                    Thread.Sleep(10);
                }
            }
            // Item detail is removed only from a parsed copy used for logging; NativeResponse
            // keeps the full text, so Check.Items is still filled when callers parse it.
            if (!string.IsNullOrWhiteSpace(NativeResponse))
            {
                // Strip out the ItemLists, they pollute the logging and do not contribute to rendering the POSitouch Check response
                try
                {
                    XmlDocument xdRemove = new XmlDocument();
                    xdRemove.InnerXml = NativeResponse;
                    // Each top-level node is passed to StripItemData, which removes ItemDetail
                    // elements at any depth and marks each parent that lost some with a count.
                    foreach (XmlNode xnRemove in xdRemove.ChildNodes)
                    {
                        StripItemData(xdRemove, xnRemove);
                    }

                    if (_TablePayLog >= 1) RaiseAnnounceLogging(LogType.CommLog, string.Format("POS_POSitouch.DropXmlFileForResponse: POSitouch Response (ItemDetail removed) => {0}", xdRemove.InnerXml));
                }
                catch (Exception ex)
                {
                    RaiseAnnounceLogging(LogType.CommLog, string.Format("POS_POSitouch.DropXmlFileForResponse: POSitouch Response (ItemDetail stripping exception) => {0}", ex.ToString()));
                    RaiseAnnounceLogging(LogType.CommLog, string.Format("POS_POSitouch.DropXmlFileForResponse: POSitouch Response (ItemDetail removed) => {0}", NativeResponse));
                }
            }
            else
            {
                if (_TablePayLog >= 1) RaiseAnnounceLogging(LogType.CommLog, "POS_POSitouch.DropXmlFileForResponse: POSitouch returned no response");
            }
            #endregion

            #region Pass back results

            // False only when the deadline has passed with nothing read; a reply that arrived in
            // time, even late in the last pass, gives true.
            if (DateTime.Now > dtTimeOut && string.IsNullOrWhiteSpace(NativeResponse))
            {
                if (_TablePayLog >= 1) RaiseAnnounceLogging(LogType.CommLog, "POS_POSitouch.DropXmlFileForResponse: Timeout waiting for POSitouch response (10 seconds)");
                return false;
            }
            else
            {
                return true;
            }
            #endregion
        }

        /// <summary>
        /// Recursively removes every ItemDetail element under n. Each parent that lost any gains an
        /// __ITEMS_REMOVED__ attribute with the count. Matches are collected first and removed
        /// after the loop, because removing children while iterating ChildNodes would disturb the
        /// enumeration. A removed ItemDetail is never descended into. For example, a Check with
        /// three ItemDetail children ends with none and __ITEMS_REMOVED__ set to 3.
        /// </summary>
        public void StripItemData(XmlDocument doc, XmlNode n)
        {
            if (n.HasChildNodes == false)
            {
                return;
            }

            List<XmlNode> removes = new List<XmlNode>();
            int removedItemCount = 0;

            // Only direct children named exactly ItemDetail are collected at this level; other
            // children with content are searched recursively.
            foreach (XmlNode x in n.ChildNodes)
            {
                if (x.Name.Equals("ItemDetail"))
                {
                    removes.Add(x);
                    continue;
                }
                if (x.HasChildNodes)
                {
                    StripItemData(doc, x);
                }
            }
            foreach (XmlNode x in removes)
            {
                n.RemoveChild(x);
                removedItemCount++;
            }

            if (removedItemCount > 0)
            {
                XmlAttribute attr = doc.CreateAttribute("__ITEMS_REMOVED__");
                attr.Value = removedItemCount.ToString();
                // The attribute goes on the parent itself, so the logged XML shows where items
                // were and how many.
                n.Attributes.Append(attr);
            }
        }


        /// <summary>
        /// Base for the two request types, holding the id that names the request and reply files.
        /// Only the open-checks request writes it into its XML; order updates carry it through
        /// UpdateOrder.ReferenceNumber instead.
        /// </summary>
        public abstract class POSitouchRequest
        {
            //Unique Request ID
            public int ResponseFileId = 0;

            public POSitouchRequest()
            {

            }
        }

        /// <summary>
        /// Builds the OpenChecksRequest XML sent as a query. Check, server and table default to "0"
        /// and ServerMagCard to empty. Only non-blank fields are written, so
        /// CloseTableIfPaidInFull, which sets server and check only, still sends TableNumber 0.
        /// </summary>
        public class POSitouchOpenCheckQueryRequest : POSitouchRequest
        {
            public const string __XMLROOTNODENAME = "OpenChecksRequest";

            internal string CheckNumber = "0";
            internal string ServerNumber = "0";
            internal string TableNumber = "0";
            internal string ServerMagCard = string.Empty;

            internal string Xml
            {
                get
                {
                    return GetXml();
                }
                set
                {
                    LoadXml(value);
                }
            }

            private string GetXml()
            {
                XmlDocument xmlDoc = new XmlDocument();
                // The indexer on the document returns the root element just appended, which all
                // later children are added to.
                xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME));
                XmlNode xmlRoot = xmlDoc[__XMLROOTNODENAME];

                xmlRoot.AppendChild(xmlDoc.CreateElement("ResponseFileName"));
                // ResponseFileName carries the id padded to six digits, for example 000042, the
                // same digits that appear in the reply file name the sender waits for.
                xmlRoot["ResponseFileName"].InnerText = this.ResponseFileId.ToString().PadLeft(6, '0');

                if (!string.IsNullOrWhiteSpace(this.CheckNumber))
                {
                    xmlRoot.AppendChild(xmlDoc.CreateElement("CheckNumber")).InnerText = this.CheckNumber;
                }

                if (!string.IsNullOrWhiteSpace(this.ServerNumber))
                {
                    xmlRoot.AppendChild(xmlDoc.CreateElement("ServerNumber")).InnerText = this.ServerNumber;
                }

                if (!string.IsNullOrWhiteSpace(this.ServerMagCard))

                {
                    xmlRoot.AppendChild(xmlDoc.CreateElement("ServerMagCard")).InnerText = this.ServerMagCard;
                }

                if (!string.IsNullOrWhiteSpace(this.TableNumber))
                {
                    xmlRoot.AppendChild(xmlDoc.CreateElement("TableNumber")).InnerText = this.TableNumber;
                }

                // The document has no XML declaration, so OuterXml is just the root element and
                // its children.
                return xmlDoc.OuterXml;
            }

            private void LoadXml(string value)
            {
            }
        }

        /// <summary>
        /// Parses an open-checks reply: header fields by name, plus one Check for each Check
        /// element directly under the document's first node. Names are compared after upper-casing,
        /// so "check" and "CHECK" both count, and unknown elements are ignored. Malformed XML is
        /// swallowed, leaving every field at its default and Checks empty.
        /// </summary>
        public class POSitouchOpenCheckQueryResponse
        {
            public List<Check> Checks = new List<Check>();

            public string StoreNumber = string.Empty;
            public string BusinessDate = string.Empty;
            public string TransactionDate = string.Empty;
            public string TransactionTime = string.Empty;
            public string FileTime = string.Empty;
            public string PeriodicOpenChecks = string.Empty;

            internal string Xml
            {
                get
                {
                    return GetXml();
                }
                set
                {
                    LoadXml(value);
                }
            }

            public POSitouchOpenCheckQueryResponse()
            {
            }

            public POSitouchOpenCheckQueryResponse(string xmlData)
                : this()
            {
                this.Xml = xmlData;
            }

            public static POSitouchOpenCheckQueryResponse ParseResponse(string xmlResponse)
            {
                POSitouchOpenCheckQueryResponse ret = new POSitouchOpenCheckQueryResponse();
                ret.Xml = xmlResponse;
                return ret;
            }

            private string GetXml()
            {
                return string.Empty;
            }

            private void LoadXml(string value)
            {
                try
                {
                    XmlDocument xmlDoc = new XmlDocument();
                    xmlDoc.InnerXml = value;

                    if (xmlDoc.ChildNodes.Count == 0)
                    {
                        return;
                    }

                    foreach (XmlNode n in xmlDoc.ChildNodes[0].ChildNodes)
                    {
                        switch (n.Name.ToUpper())
                        {
                            case "STORENUMBER":
                                this.StoreNumber = n.InnerText;
                                break;
                            case "BUSINESSDATE":
                                this.BusinessDate = n.InnerText;
                                break;
                            case "TRANSACTIONDATE":
                                this.TransactionDate = n.InnerText;
                                break;
                            case "TRANSACTIONTIME":
                                this.TransactionTime = n.InnerText;
                                break;
                            case "FILETIME":
                                this.FileTime = n.InnerText;
                                break;
                            case "PERIODICOPENCHECKS":
                                this.PeriodicOpenChecks = n.InnerText;
                                break;
                            // Each Check element is handed to Check as its own XML, which parses
                            // the header, items and authorizations separately.
                            case "CHECK":
                                Check newCheck = new Check();
                                newCheck.Xml = n.OuterXml;
                                this.Checks.Add(newCheck);
                                break;
                        }
                    }
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// Wraps UpdateOrder.Xml in an Orders root. ResponseFileId is not written into the XML
        /// itself; callers copy it into UpdateOrder.ReferenceNumber, which the confirmation must
        /// echo.
        /// </summary>
        public class POSitouchOrderUpdateRequest : POSitouchRequest
        {
            public const string __XMLROOTNODENAME = "Orders";

            public UpdateOrder UpdateOrder = new UpdateOrder();

            internal string Xml
            {
                get
                {
                    return GetXml();
                }
                set
                {
                    LoadXml(value);
                }
            }

            private string GetXml()
            {
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME));
                XmlNode xmlRoot = xmlDoc[__XMLROOTNODENAME];

                // UpdateOrder.Xml is parsed again as the root's content, so it must be a
                // well-formed fragment.
                xmlRoot.InnerXml = this.UpdateOrder.Xml;

                return xmlDoc.OuterXml;
            }

            private void LoadXml(string value)
            {
            }
        }

        public class POSitouchOrderUpdateResponse
        {
            internal string Xml
            {
                get
                {
                    return GetXml();
                }
                set
                {
                    LoadXml(value);
                }
            }

            public List<Check> Checks = new List<Check>();

            public string StoreNumber = string.Empty;
            public string BusinessDate = string.Empty;
            public OrderConfirmation OrderConfirmation = new OrderConfirmation();
            public string TransactionDate = string.Empty;
            public string TransactionTime = string.Empty;
            public string FileTime = string.Empty;
            public string PeriodicOpenChecks = string.Empty;

            public POSitouchOrderUpdateResponse()
            {
            }

            public POSitouchOrderUpdateResponse(string xmlData)
                : this()
            {
                this.Xml = xmlData;
            }

            public static POSitouchOpenCheckQueryResponse ParseResponse(string xmlResponse)
            {
                POSitouchOpenCheckQueryResponse ret = new POSitouchOpenCheckQueryResponse();
                ret.Xml = xmlResponse;
                return ret;
            }

            private string GetXml()
            {
                return string.Empty;
            }

            private void LoadXml(string value)
            {
                try
                {
                    XmlDocument xmlDoc = new XmlDocument();
                    xmlDoc.InnerXml = value;

                    if (xmlDoc.ChildNodes.Count == 0)
                    {
                        return;
                    }
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// One card tender inside a PaymentDetail, written when a check is closed. Amount and
        /// Gratuity are written with two decimals in the invariant culture, and the flags as Y or
        /// N.
        /// </summary>
        public class CardPayment
        {
            public const string __XMLROOTNODENAME = "CardPayment";

            public decimal AdditionalTip = 0;
            public decimal Amount = 0;
            public string ApprovalCode = string.Empty;
            public string CardNumber = string.Empty;
            public string CardType = string.Empty;
            public bool DebitCard = false;
            public string DebitProcessing = "Y";
            public string ExpirationDate = string.Empty;
            public decimal Gratuity = 0;
            public string ReferenceNumber = string.Empty;
            public bool RestrictEdit = true;
            public int SlipCopies = 0;

            public string Xml
            {
                get
                {
                    return GetXmlData();
                }
                set
                {
                    LoadXmlData(value);
                }
            }

            private string GetXmlData()
            {
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME));
                XmlNode xmlRoot = xmlDoc[__XMLROOTNODENAME];

                // AdditionalTip is written only when above zero and as an empty element otherwise.
                xmlRoot.AppendChild(xmlDoc.CreateElement("AdditionalTip")).InnerText = this.AdditionalTip > 0 ? this.AdditionalTip.ToString("f") : "";
                xmlRoot.AppendChild(xmlDoc.CreateElement("CardType")).InnerText = this.CardType;
                xmlRoot.AppendChild(xmlDoc.CreateElement("CardNumber")).InnerText = this.CardNumber;
                xmlRoot.AppendChild(xmlDoc.CreateElement("ExpirationDate")).InnerText = this.ExpirationDate;
                xmlRoot.AppendChild(xmlDoc.CreateElement("ReferenceNumber")).InnerText = this.ReferenceNumber;
                xmlRoot.AppendChild(xmlDoc.CreateElement("ApprovalCode")).InnerText = this.ApprovalCode;
                xmlRoot.AppendChild(xmlDoc.CreateElement("Amount")).InnerText = this.Amount.ToString("F", CultureInfo.InvariantCulture);
                xmlRoot.AppendChild(xmlDoc.CreateElement("Gratuity")).InnerText = this.Gratuity.ToString("F", CultureInfo.InvariantCulture);
                xmlRoot.AppendChild(xmlDoc.CreateElement("SlipCopies")).InnerText = this.SlipCopies.ToString();

                //POSitouch4 new
                if (!string.Equals(this.CardType, __CARDTYPE_CASH.ToString()))
                {
                    // The debit tags are skipped when CardType equals the cash code as text;
                    // because the gift code has the same value, gift payments skip them too.
                    xmlRoot.AppendChild(xmlDoc.CreateElement("DebitCard")).InnerText = this.DebitCard ? "Y" : "N";
                    xmlRoot.AppendChild(xmlDoc.CreateElement("DebitProcessing")).InnerText = this.DebitProcessing;
                }


                xmlRoot.AppendChild(xmlDoc.CreateElement("RestrictEdit")).InnerText = this.RestrictEdit ? "Y" : "N";

                // The result has no XML declaration, so PaymentDetail can append it to its own
                // content.
                return "<" + __XMLROOTNODENAME + ">" + xmlRoot.InnerXml + "</" + __XMLROOTNODENAME + ">";
            }

            /// <summary>
            /// Copies only elements that are present and keeps defaults for the rest. Numbers that
            /// do not parse become 0, and DebitCard and RestrictEdit are true only for an exact
            /// "Y". Any parse error is swallowed.
            /// </summary>
            private void LoadXmlData(string xmlData)
            {
                try
                {
                    XmlDocument xmlDoc = new XmlDocument();
                    xmlDoc.InnerXml = xmlData;
                    XmlNode xmlRoot = xmlDoc[__XMLROOTNODENAME];

                    if (xmlRoot == null)
                    {
                        return;
                    }

                    if (xmlRoot["CardType"] != null)
                    {
                        this.CardType = xmlRoot["CardType"].InnerText;
                    }

                    if (xmlRoot["CardNumber"] != null)
                    {
                        this.CardNumber = xmlRoot["CardNumber"].InnerText;
                    }

                    if (xmlRoot["ExpirationDate"] != null)
                    {
                        this.ExpirationDate = xmlRoot["ExpirationDate"].InnerText;
                    }

                    if (xmlRoot["ReferenceNumber"] != null)
                    {
                        this.ReferenceNumber = xmlRoot["ReferenceNumber"].InnerText;
                    }

                    if (xmlRoot["ApprovalCode"] != null)
                    {
                        this.ApprovalCode = xmlRoot["ApprovalCode"].InnerText;
                    }

                    if (xmlRoot["Amount"] != null)
                    {
                        decimal val = 0;
                        decimal.TryParse(xmlRoot["Amount"].InnerText, NumberStyles.Any, CultureInfo.InvariantCulture, out val);
                        this.Amount = val;
                    }

                    if (xmlRoot["Gratuity"] != null)
                    {
                        decimal val = 0;
                        decimal.TryParse(xmlRoot["Gratuity"].InnerText, NumberStyles.Any, CultureInfo.InvariantCulture, out val);
                        this.Gratuity = val;
                    }

                    if (xmlRoot["SlipCopies"] != null)
                    {
                        int val = 0;
                        int.TryParse(xmlRoot["SlipCopies"].InnerText, out val);
                        this.SlipCopies = val;
                    }

                    //POSitouch4 new
                    if (xmlRoot["DebitCard"] != null)
                    {
                        this.DebitCard = xmlRoot["DebitCard"].InnerText.Equals("Y");
                    }

                    if (xmlRoot["DebitProcessing"] != null)
                    {
                        this.DebitProcessing = xmlRoot["DebitProcessing"].InnerText;
                    }

                    if (xmlRoot["RestrictEdit"] != null)
                    {
                        this.RestrictEdit = xmlRoot["RestrictEdit"].InnerText.Equals("Y");
                    }

                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// One check from an open-checks reply, with its header, item lines and card
        /// authorizations. PaidInFull is computed on every read, so it reflects any later change to
        /// the header or the authorization list.
        /// </summary>
        public class Check
        {
            public const string __XMLROOTNODENAME = "Check";

            public CheckHeader CheckHeader = new CheckHeader();
            public List<CreditCardAuth> CreditCardAuthorizations = new List<CreditCardAuth>();
            public List<ItemDetail> Items = new List<ItemDetail>();

            public bool PaidInFull
            {
                get
                {
                    return GetCheckIsPaidInFull();
                }
            }

            public string Xml
            {
                get
                {
                    return GetXmlData();
                }
                set
                {
                    LoadXmlData(value);
                }
            }

            /// <summary>
            /// With no expected gratuity, a check is paid once authorization amounts reach
            /// CheckTotal; 49.99 against 50.00 leaves 0.01 and is unpaid. With one, amounts must
            /// reach CheckTotal and amounts plus gratuities must reach CheckTotal plus the expected
            /// gratuity. For example, total 50.00, expected 8.00 and one 50.00 authorization with a
            /// 5.00 tip gives 50 + 8 - 55 = 3, so unpaid; an 8.00 tip makes it paid.
            /// </summary>
            private bool GetCheckIsPaidInFull()
            {

                if (this.CheckHeader.ExpectedGratuityAmount > 0)
                {
                    // authAmt counts amounts only; authAmtAll adds each authorization's gratuity
                    // on top.
                    decimal authAmt = CreditCardAuthorizations.Sum(x => x.Amount);
                    decimal authAmtAll = CreditCardAuthorizations.Sum(x => x.Amount + x.Gratuity);

                    if (authAmt >= CheckHeader.CheckTotal && (this.CheckHeader.CheckTotal + this.CheckHeader.ExpectedGratuityAmount - authAmtAll <= 0))
                        return true;
                    else
                        return false;
                }
                else
                {
                    decimal authAmt = CreditCardAuthorizations.Sum(x => x.Amount);
                    return CheckHeader.CheckTotal - authAmt <= 0;
                }

            }

            /// <summary>
            /// Writes the header element followed by each item element in list order.
            /// </summary>
            private string GetXmlData()
            {
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME));
                XmlNode xmlRoot = xmlDoc[__XMLROOTNODENAME];

                xmlRoot.InnerXml = this.CheckHeader.Xml;

                if (this.Items.Count > 0)
                {
                    foreach (ItemDetail i in this.Items)
                    {
                        // Appending to InnerXml re-parses the whole content each time, so each
                        // item's XML must be a well-formed element.
                        xmlRoot.InnerXml += i.Xml;
                    }
                }

                return xmlDoc.InnerXml;
            }

            /// <summary>
            /// Child elements are read in three passes: the header, then every ItemDetail and every
            /// CreditCardAuth directly under Check. Elements nested deeper are not seen. The lists
            /// are appended to, so loading a second time doubles them.
            /// </summary>
            private void LoadXmlData(string xmlData)
            {
                try
                {
                    XmlDocument xmlDoc = new XmlDocument();
                    xmlDoc.InnerXml = xmlData;
                    XmlNode xmlRoot = xmlDoc[__XMLROOTNODENAME];

                    if (xmlRoot == null)
                    {
                        return;
                    }

                    // The header is parsed from its own outer XML, and a missing header leaves
                    // every header field at its default.
                    if (xmlRoot["CheckHeader"] != null)
                    {
                        this.CheckHeader.Xml = xmlRoot["CheckHeader"].OuterXml;
                    }

                    foreach (XmlNode xn in xmlRoot.ChildNodes.Cast<XmlNode>().Where(x => x.Name.Equals("ItemDetail")))
                    {
                        ItemDetail i = new ItemDetail();
                        i.Xml = xn.OuterXml;
                        this.Items.Add(i);
                    }

                    foreach (XmlNode xn in xmlRoot.ChildNodes.Cast<XmlNode>().Where(x => x.Name.Equals("CreditCardAuth")))
                    {
                        CreditCardAuth ccAuth = new CreditCardAuth();
                        ccAuth.Xml = xn.OuterXml;
                        this.CreditCardAuthorizations.Add(ccAuth);
                    }


                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// Header fields of one check. Everything is kept as text except the money fields and
        /// GratuityNumber. When written, text fields appear only when non-blank and amounts only
        /// when non-zero.
        /// </summary>
        public class CheckHeader
        {
            public const string __XMLROOTNODENAME = "CheckHeader";

            public string CheckNumber = string.Empty;
            public string CheckOpenDate = string.Empty;
            public string CheckOpenTime = string.Empty;
            public string CheckPrintTime = string.Empty;
            public decimal ExpectedGratuityAmount = 0;
            public int GratuityNumber = 0;
            public string TerminalNumber = string.Empty;
            public string TerminalName = string.Empty;
            public string TableNumber = string.Empty;
            public string CostCenter = string.Empty;
            public string CostCenterName = string.Empty;
            public string StationNumber = string.Empty;
            public string MenuNumber = string.Empty;
            public string ServerNumber = string.Empty;
            public string ServerName = string.Empty;
            public string UserType = string.Empty;
            public string UserTypeNumber = string.Empty;
            public string ServerCheckNumber = string.Empty;
            public string NumberInParty = string.Empty;
            public decimal CheckTotal = 0;
            public decimal Tax1 = 0;
            public decimal Tax2 = 0;
            public decimal Tax3 = 0;
            public decimal TaxTotal = 0;
            public string OpenAtTerminal = string.Empty;

            public string Xml
            {
                get
                {
                    return GetXmlData();
                }
                set
                {
                    LoadXmlData(value);
                }
            }

            private string GetXmlData()
            {
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME));
                XmlNode xmlRoot = xmlDoc[__XMLROOTNODENAME];

                if (!string.IsNullOrWhiteSpace(this.CheckNumber))
                {
                    xmlRoot.AppendChild(xmlDoc.CreateElement("CheckNumber")).InnerText = this.CheckNumber;
                }

                if (!string.IsNullOrWhiteSpace(this.CheckOpenDate))
                {
                    xmlRoot.AppendChild(xmlDoc.CreateElement("CheckOpenDate")).InnerText = this.CheckOpenDate;
                }

                if (!string.IsNullOrWhiteSpace(this.CheckOpenTime))
                {
                    xmlRoot.AppendChild(xmlDoc.CreateElement("CheckOpenTime")).InnerText = this.CheckOpenTime;
                }

                if (!string.IsNullOrWhiteSpace(this.CheckPrintTime))
                {
                    xmlRoot.AppendChild(xmlDoc.CreateElement("CheckPrintTime")).InnerText = this.CheckPrintTime;
                }

                if (!string.IsNullOrWhiteSpace(this.TerminalNumber))
                {
                    xmlRoot.AppendChild(xmlDoc.CreateElement("TerminalNumber")).InnerText = this.TerminalNumber;
                }

                if (!string.IsNullOrWhiteSpace(this.TerminalName))
                {
                    xmlRoot.AppendChild(xmlDoc.CreateElement("TerminalName")).InnerText = this.TerminalName;
                }

                if (!string.IsNullOrWhiteSpace(this.TableNumber))
                {
                    xmlRoot.AppendChild(xmlDoc.CreateElement("TableNumber")).InnerText = this.TableNumber;
                }

                if (!string.IsNullOrWhiteSpace(this.CostCenter))
                {
                    xmlRoot.AppendChild(xmlDoc.CreateElement("CostCenter")).InnerText = this.CostCenter;
                }

                if (!string.IsNullOrWhiteSpace(this.CostCenterName))
                {
                    xmlRoot.AppendChild(xmlDoc.CreateElement("CostCenterName")).InnerText = this.CostCenterName;
                }

                if (!string.IsNullOrWhiteSpace(this.StationNumber))
                {
                    xmlRoot.AppendChild(xmlDoc.CreateElement("StationNumber")).InnerText = this.StationNumber;
                }

                if (!string.IsNullOrWhiteSpace(this.MenuNumber))
                {
                    xmlRoot.AppendChild(xmlDoc.CreateElement("MenuNumber")).InnerText = this.MenuNumber;
                }

                if (!string.IsNullOrWhiteSpace(this.ServerNumber))
                {
                    xmlRoot.AppendChild(xmlDoc.CreateElement("ServerNumber")).InnerText = this.ServerNumber;
                }

                if (!string.IsNullOrWhiteSpace(this.ServerName))
                {
                    xmlRoot.AppendChild(xmlDoc.CreateElement("ServerName")).InnerText = this.ServerName;
                }

                if (!string.IsNullOrWhiteSpace(this.UserType))
                {
                    xmlRoot.AppendChild(xmlDoc.CreateElement("UserType")).InnerText = this.UserType;
                }

                if (!string.IsNullOrWhiteSpace(this.UserTypeNumber))
                {
                    xmlRoot.AppendChild(xmlDoc.CreateElement("UserTypeNumber")).InnerText = this.UserTypeNumber;
                }

                if (!string.IsNullOrWhiteSpace(this.ServerCheckNumber))
                {
                    xmlRoot.AppendChild(xmlDoc.CreateElement("ServerCheckNumber")).InnerText = this.ServerCheckNumber;
                }

                if (!string.IsNullOrWhiteSpace(this.NumberInParty))
                {
                    xmlRoot.AppendChild(xmlDoc.CreateElement("NumberInParty")).InnerText = this.NumberInParty;
                }

                // A zero amount is left out and reads back as 0, so the written form keeps the
                // value.
                if (CheckTotal != 0)
                {
                    xmlRoot.AppendChild(xmlDoc.CreateElement("CheckTotal")).InnerText = this.CheckTotal.ToString("F");
                }

                if (Tax1 != 0)
                {
                    xmlRoot.AppendChild(xmlDoc.CreateElement("Tax1")).InnerText = this.Tax1.ToString("F");
                }

                if (Tax2 != 0)
                {
                    xmlRoot.AppendChild(xmlDoc.CreateElement("Tax2")).InnerText = this.Tax2.ToString("F");
                }

                if (TaxTotal != 0)
                {
                    xmlRoot.AppendChild(xmlDoc.CreateElement("TaxTotal")).InnerText = this.TaxTotal.ToString("F");
                }

                if (!string.IsNullOrWhiteSpace(this.OpenAtTerminal))
                {
                    xmlRoot.AppendChild(xmlDoc.CreateElement("OpenAtTerminal")).InnerText = this.OpenAtTerminal;
                }

                return xmlDoc.InnerXml;
            }

            /// <summary>
            /// Each element is copied only when present. Amounts are parsed with the invariant
            /// culture and NumberStyles.Any, so "12.50" gives 12.50 on any machine, and text that
            /// does not parse becomes 0.
            /// </summary>
            private void LoadXmlData(string xmlData)
            {
                try
                {
                    XmlDocument xmlDoc = new XmlDocument();
                    xmlDoc.InnerXml = xmlData;
                    XmlNode xmlRoot = xmlDoc[__XMLROOTNODENAME];

                    if (xmlRoot == null)
                    {
                        return;
                    }

                    if (xmlRoot["CheckNumber"] != null)
                    {
                        this.CheckNumber = xmlRoot["CheckNumber"].InnerText;
                    }

                    if (xmlRoot["CheckOpenDate"] != null)
                    {
                        this.CheckOpenDate = xmlRoot["CheckOpenDate"].InnerText;
                    }

                    if (xmlRoot["CheckOpenTime"] != null)
                    {
                        this.CheckOpenTime = xmlRoot["CheckOpenTime"].InnerText;
                    }

                    if (xmlRoot["CheckPrintTime"] != null)
                    {
                        this.CheckPrintTime = xmlRoot["CheckPrintTime"].InnerText;
                    }

                    if (xmlRoot["ExpectedGratuityAmount"] != null)
                    {
                        decimal val = 0;
                        decimal.TryParse(xmlRoot["ExpectedGratuityAmount"].InnerText, NumberStyles.Any, CultureInfo.InvariantCulture, out val);
                        ExpectedGratuityAmount = val;
                    }

                    if (xmlRoot["GratuityNumber"] != null)
                    {
                        int val = 0;
                        // GratuityNumber is parsed as an integer with NumberStyles.Any; a
                        // non-numeric value leaves 0.
                        int.TryParse(xmlRoot["GratuityNumber"].InnerText, NumberStyles.Any, CultureInfo.InvariantCulture, out val);
                        GratuityNumber = val;
                    }

                    if (xmlRoot["TerminalNumber"] != null)
                    {
                        this.TerminalNumber = xmlRoot["TerminalNumber"].InnerText;
                    }

                    if (xmlRoot["TerminalName"] != null)
                    {
                        this.TerminalName = xmlRoot["TerminalName"].InnerText;
                    }

                    if (xmlRoot["TableNumber"] != null)
                    {
                        this.TableNumber = xmlRoot["TableNumber"].InnerText;
                    }

                    if (xmlRoot["CostCenter"] != null)
                    {
                        this.CostCenter = xmlRoot["CostCenter"].InnerText;
                    }

                    if (xmlRoot["CostCenterName"] != null)
                    {
                        this.CostCenterName = xmlRoot["CostCenterName"].InnerText;
                    }

                    if (xmlRoot["StationNumber"] != null)
                    {
                        this.StationNumber = xmlRoot["StationNumber"].InnerText;
                    }

                    if (xmlRoot["MenuNumber"] != null)
                    {
                        this.MenuNumber = xmlRoot["MenuNumber"].InnerText;
                    }

                    if (xmlRoot["ServerNumber"] != null)
                    {
                        this.ServerNumber = xmlRoot["ServerNumber"].InnerText;
                    }

                    if (xmlRoot["ServerName"] != null)
                    {
                        this.ServerName = xmlRoot["ServerName"].InnerText;
                    }

                    if (xmlRoot["UserType"] != null)
                    {
                        this.UserType = xmlRoot["UserType"].InnerText;
                    }

                    if (xmlRoot["UserTypeNumber"] != null)
                    {
                        this.UserTypeNumber = xmlRoot["UserTypeNumber"].InnerText;
                    }

                    if (xmlRoot["ServerCheckNumber"] != null)
                    {
                        this.ServerCheckNumber = xmlRoot["ServerCheckNumber"].InnerText;
                    }

                    if (xmlRoot["NumberInParty"] != null)
                    {
                        this.NumberInParty = xmlRoot["NumberInParty"].InnerText;
                    }

                    if (xmlRoot["CheckTotal"] != null)
                    {
                        decimal val = 0;
                        decimal.TryParse(xmlRoot["CheckTotal"].InnerText, NumberStyles.Any, CultureInfo.InvariantCulture, out val);
                        CheckTotal = val;
                    }

                    if (xmlRoot["Tax1"] != null)
                    {
                        decimal val = 0;
                        decimal.TryParse(xmlRoot["Tax1"].InnerText, NumberStyles.Any, CultureInfo.InvariantCulture, out val);
                        Tax1 = val;
                    }

                    if (xmlRoot["Tax2"] != null)
                    {
                        decimal val = 0;
                        decimal.TryParse(xmlRoot["Tax2"].InnerText, NumberStyles.Any, CultureInfo.InvariantCulture, out val);
                        Tax2 = val;
                    }

                    if (xmlRoot["Tax3"] != null)
                    {
                        decimal val = 0;
                        decimal.TryParse(xmlRoot["Tax3"].InnerText, NumberStyles.Any, CultureInfo.InvariantCulture, out val);
                        Tax3 = val;
                    }

                    if (xmlRoot["TaxTotal"] != null)
                    {
                        decimal val = 0;
                        decimal.TryParse(xmlRoot["TaxTotal"].InnerText, NumberStyles.Any, CultureInfo.InvariantCulture, out val);
                        TaxTotal = val;
                    }

                    if (xmlRoot["OpenAtTerminal"] != null)
                    {
                        this.OpenAtTerminal = xmlRoot["OpenAtTerminal"].InnerText;
                    }

                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// One card authorization on a check. For a payment post it is written with all its payment
        /// fields. With DeleteAuthorization set it is written as only ReferenceNumber plus a
        /// DeleteAuthorization flag of Y, which the outer DeleteAuthorization method uses to remove
        /// an authorization.
        /// </summary>
        public class CreditCardAuth
        {
            public const string __XMLROOTNODENAME = "CreditCardAuth";

            public decimal AdditionalTip = 0;
            public decimal Amount = 0;
            public string ApprovalCode = string.Empty;
            public string CardHolderName = string.Empty;
            public string CardNumber = string.Empty;
            public string CardType = string.Empty;
            public bool Debit = false;
            public string DebitProcessing = "Y";
            public bool DeleteAuthorization = false;
            public string ExpirationDate = string.Empty;
            public decimal GCRemainingBalance = 0;
            public decimal Gratuity = 0;
            public string ReferenceNumber = string.Empty;
            public bool RestrictEdit = true;
            public int SlipCopies = 0;

            public string Xml
            {
                get
                {
                    return GetXmlData();
                }
                set
                {
                    LoadXmlData(value);
                }
            }

            private string GetXmlData()
            {
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME));
                XmlNode xmlRoot = xmlDoc[__XMLROOTNODENAME];

                // ReferenceNumber is written first and in both modes, because it identifies the
                // authorization for a delete as well as for a post.
                xmlRoot.AppendChild(xmlDoc.CreateElement("ReferenceNumber")).InnerText = ReferenceNumber;

                if (!this.DeleteAuthorization)
                {
                    // Money fields use two decimals in the invariant culture, so 12.5 is written
                    // as 12.50 whatever the machine's culture.
                    xmlRoot.AppendChild(xmlDoc.CreateElement("Amount")).InnerText = this.Amount.ToString("F", CultureInfo.InvariantCulture);
                    xmlRoot.AppendChild(xmlDoc.CreateElement("ApprovalCode")).InnerText = this.ApprovalCode.ToString();
                    xmlRoot.AppendChild(xmlDoc.CreateElement("CardNumber")).InnerText = this.CardNumber;
                    xmlRoot.AppendChild(xmlDoc.CreateElement("CardHolderName")).InnerText = this.CardHolderName;
                    xmlRoot.AppendChild(xmlDoc.CreateElement("Debit")).InnerText = this.Debit ? "Y" : "N";
                    xmlRoot.AppendChild(xmlDoc.CreateElement("ExpirationDate")).InnerText = this.ExpirationDate;
                    xmlRoot.AppendChild(xmlDoc.CreateElement("Gratuity")).InnerText = this.Gratuity.ToString("F", CultureInfo.InvariantCulture);
                    xmlRoot.AppendChild(xmlDoc.CreateElement("SlipCopies")).InnerText = this.SlipCopies.ToString();
                    xmlRoot.AppendChild(xmlDoc.CreateElement("DebitProcessing")).InnerText = DebitProcessing;
                    xmlRoot.AppendChild(xmlDoc.CreateElement("RestrictEdit")).InnerText = this.RestrictEdit ? "Y" : "N";

                    //POSitouch4 new
                    xmlRoot.AppendChild(xmlDoc.CreateElement("AdditionalTip")).InnerText = this.AdditionalTip.ToString("F", CultureInfo.InvariantCulture);
                    xmlRoot.AppendChild(xmlDoc.CreateElement("GCRemainingBalance")).InnerText = this.GCRemainingBalance.ToString("F", CultureInfo.InvariantCulture);
                }
                else
                {
                    // In delete mode the payment fields are omitted, so a delete request carries
                    // no amount, card number or approval code.
                    xmlRoot.AppendChild(xmlDoc.CreateElement("DeleteAuthorization")).InnerText = "Y";
                }

                return xmlDoc.InnerXml;
            }

            /// <summary>
            /// Reads amount, approval code, card number, holder, debit flag, expiry, gratuity,
            /// reference and slip copies from a check reply. CloseTableIfPaidInFull and
            /// ParseCheckQueryResponse work from these values. Debit is true only for an exact "Y",
            /// and numbers that do not parse become 0.
            /// </summary>
            private void LoadXmlData(string xmlData)
            {
                try
                {
                    XmlDocument xmlDoc = new XmlDocument();
                    xmlDoc.InnerXml = xmlData;
                    XmlNode xmlRoot = xmlDoc[__XMLROOTNODENAME];

                    if (xmlRoot == null)
                    {
                        return;
                    }

                    if (xmlRoot["Amount"] != null)
                    {
                        decimal val = 0;
                        decimal.TryParse(xmlRoot["Amount"].InnerText, NumberStyles.Any, CultureInfo.InvariantCulture, out val);
                        this.Amount = val;
                    }

                    if (xmlRoot["ApprovalCode"] != null)
                    {
                        this.ApprovalCode = xmlRoot["ApprovalCode"].InnerText;
                    }

                    if (xmlRoot["CardNumber"] != null)
                    {
                        this.CardNumber = xmlRoot["CardNumber"].InnerText;
                    }

                    if (xmlRoot["CardHolderName"] != null)
                    {
                        this.CardHolderName = xmlRoot["CardHolderName"].InnerText;
                    }

                    if (xmlRoot["Debit"] != null)
                    {
                        this.Debit = string.Equals(xmlRoot["Debit"].InnerText, "Y");
                    }

                    if (xmlRoot["ExpirationDate"] != null)
                    {
                        this.ExpirationDate = xmlRoot["ExpirationDate"].InnerText;
                    }

                    if (xmlRoot["Gratuity"] != null)
                    {
                        decimal val = 0;
                        decimal.TryParse(xmlRoot["Gratuity"].InnerText, NumberStyles.Any, CultureInfo.InvariantCulture, out val);
                        this.Gratuity = val;
                    }

                    if (xmlRoot["ReferenceNumber"] != null)
                    {
                        this.ReferenceNumber = xmlRoot["ReferenceNumber"].InnerText;
                    }

                    if (xmlRoot["SlipCopies"] != null)
                    {
                        int val = 0;
                        int.TryParse(xmlRoot["SlipCopies"].InnerText, out val);
                        this.SlipCopies = val;
                    }

                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// One item line of a check, kept as text except the two prices. These elements are removed
        /// from the logged copy of a reply, but Check.Items still holds them after parsing.
        /// </summary>
        public class ItemDetail
        {
            public const string __XMLROOTNODENAME = "ItemDetail";

            public string AltItemNumber = string.Empty;
            public string CellName = string.Empty;
            public string CellNumber = string.Empty;
            public string CoverCount = string.Empty;
            public string FemaleSeat = string.Empty;
            public decimal FullPrice = 0;
            public string ItemNumber = string.Empty;
            public string ItemName = string.Empty;
            public string MajorName = string.Empty;
            public string MajorNumber = string.Empty;
            public string MinorName = string.Empty;
            public string MinorNumber = string.Empty;
            public decimal NetPrice = 0;
            public string PrepSequence = string.Empty;
            public string PrepSequenceName = string.Empty;
            public string PriceLevel = string.Empty;
            public string ScreenNumber = string.Empty;
            public string Seat = string.Empty;
            public string SendTime = string.Empty;
            public string SentToPrep = string.Empty;
            public string SerialNumber = string.Empty;
            public string SplitItem = string.Empty;

            public string Xml
            {
                get
                {
                    return GetXmlData();
                }
                set
                {
                    LoadXmlData(value);
                }
            }

            private string GetXmlData()
            {
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME));
                XmlNode xmlRoot = xmlDoc[__XMLROOTNODENAME];

                xmlRoot.AppendChild(xmlDoc.CreateElement("AltItemNumber")).InnerText = this.AltItemNumber;
                xmlRoot.AppendChild(xmlDoc.CreateElement("CellName")).InnerText = this.CellName;
                xmlRoot.AppendChild(xmlDoc.CreateElement("CellNumber")).InnerText = this.CellNumber;
                xmlRoot.AppendChild(xmlDoc.CreateElement("CoverCount")).InnerText = this.CoverCount;
                xmlRoot.AppendChild(xmlDoc.CreateElement("FemaleSeat")).InnerText = this.FemaleSeat;
                // FullPrice uses "F2" and NetPrice "F"; under the invariant culture both give two
                // decimals, so 3.5 becomes 3.50.
                xmlRoot.AppendChild(xmlDoc.CreateElement("FullPrice")).InnerText = this.FullPrice.ToString("F2", CultureInfo.InvariantCulture);
                xmlRoot.AppendChild(xmlDoc.CreateElement("ItemNumber")).InnerText = this.ItemNumber;
                xmlRoot.AppendChild(xmlDoc.CreateElement("ItemName")).InnerText = this.ItemName;
                xmlRoot.AppendChild(xmlDoc.CreateElement("MajorName")).InnerText = this.MajorName;
                xmlRoot.AppendChild(xmlDoc.CreateElement("MajorNumber")).InnerText = this.MajorNumber;
                xmlRoot.AppendChild(xmlDoc.CreateElement("MinorName")).InnerText = this.MinorName;
                xmlRoot.AppendChild(xmlDoc.CreateElement("MinorNumber")).InnerText = this.MinorNumber;
                xmlRoot.AppendChild(xmlDoc.CreateElement("NetPrice")).InnerText = this.NetPrice.ToString("F", CultureInfo.InvariantCulture);
                xmlRoot.AppendChild(xmlDoc.CreateElement("PrepSequence")).InnerText = this.PrepSequence;
                xmlRoot.AppendChild(xmlDoc.CreateElement("PrepSequenceName")).InnerText = this.PrepSequenceName;
                xmlRoot.AppendChild(xmlDoc.CreateElement("PriceLevel")).InnerText = this.PriceLevel;
                xmlRoot.AppendChild(xmlDoc.CreateElement("ScreenNumber")).InnerText = this.ScreenNumber;
                xmlRoot.AppendChild(xmlDoc.CreateElement("Seat")).InnerText = this.Seat;
                xmlRoot.AppendChild(xmlDoc.CreateElement("SendTime")).InnerText = this.SendTime;
                xmlRoot.AppendChild(xmlDoc.CreateElement("SentToPrep")).InnerText = this.SentToPrep;
                xmlRoot.AppendChild(xmlDoc.CreateElement("SerialNumber")).InnerText = this.SerialNumber;
                xmlRoot.AppendChild(xmlDoc.CreateElement("SplitItem")).InnerText = this.SplitItem;

                return xmlDoc.InnerXml;
            }

            /// <summary>
            /// As in the other loaders, present elements are copied, absent ones keep their empty
            /// or zero defaults, and a parse error is swallowed.
            /// </summary>
            private void LoadXmlData(string xmlData)
            {
                try
                {
                    XmlDocument xmlDoc = new XmlDocument();
                    xmlDoc.InnerXml = xmlData;
                    XmlNode xmlRoot = xmlDoc[__XMLROOTNODENAME];

                    if (xmlRoot == null)
                    {
                        return;
                    }

                    if (xmlRoot["AltItemNumber"] != null)
                    {
                        this.AltItemNumber = xmlRoot["AltItemNumber"].InnerText;
                    }

                    if (xmlRoot["CellName"] != null)
                    {
                        this.CellName = xmlRoot["CellName"].InnerText;
                    }

                    if (xmlRoot["CellNumber"] != null)
                    {
                        this.CellNumber = xmlRoot["CellNumber"].InnerText;
                    }

                    if (xmlRoot["CoverCount"] != null)
                    {
                        this.CoverCount = xmlRoot["CoverCount"].InnerText;
                    }

                    if (xmlRoot["FemaleSeat"] != null)
                    {
                        this.FemaleSeat = xmlRoot["FemaleSeat"].InnerText;
                    }

                    if (xmlRoot["FullPrice"] != null)
                    {
                        decimal val = 0;
                        decimal.TryParse(xmlRoot["FullPrice"].InnerText, NumberStyles.Any, CultureInfo.InvariantCulture, out val);
                        this.FullPrice = val;
                    }

                    if (xmlRoot["ItemNumber"] != null)
                    {
                        this.ItemNumber = xmlRoot["ItemNumber"].InnerText;
                    }

                    if (xmlRoot["ItemName"] != null)
                    {
                        this.ItemName = xmlRoot["ItemName"].InnerText;
                    }

                    if (xmlRoot["MajorName"] != null)
                    {
                        this.MajorName = xmlRoot["MajorName"].InnerText;
                    }

                    if (xmlRoot["MajorNumber"] != null)
                    {
                        this.MajorNumber = xmlRoot["MajorNumber"].InnerText;
                    }

                    if (xmlRoot["MinorName"] != null)
                    {
                        this.MinorName = xmlRoot["MinorName"].InnerText;
                    }

                    if (xmlRoot["MinorNumber"] != null)
                    {
                        this.MinorNumber = xmlRoot["MinorNumber"].InnerText;
                    }

                    if (xmlRoot["NetPrice"] != null)
                    {
                        decimal val = 0;
                        decimal.TryParse(xmlRoot["NetPrice"].InnerText, NumberStyles.Any, CultureInfo.InvariantCulture, out val);
                        this.NetPrice = val;
                    }

                    if (xmlRoot["PrepSequence"] != null)
                    {
                        this.PrepSequence = xmlRoot["PrepSequence"].InnerText;
                    }

                    if (xmlRoot["PrepSequenceName"] != null)
                    {
                        this.PrepSequenceName = xmlRoot["PrepSequenceName"].InnerText;
                    }

                    if (xmlRoot["PriceLevel"] != null)
                    {
                        this.PriceLevel = xmlRoot["PriceLevel"].InnerText;
                    }

                    if (xmlRoot["ScreenNumber"] != null)
                    {
                        this.ScreenNumber = xmlRoot["ScreenNumber"].InnerText;
                    }

                    if (xmlRoot["Seat"] != null)
                    {
                        this.Seat = xmlRoot["Seat"].InnerText;
                    }

                    if (xmlRoot["SendTime"] != null)
                    {
                        this.SendTime = xmlRoot["SendTime"].InnerText;
                    }

                    if (xmlRoot["SentToPrep"] != null)
                    {
                        this.SentToPrep = xmlRoot["SentToPrep"].InnerText;
                    }

                    if (xmlRoot["SerialNumber"] != null)
                    {
                        this.SerialNumber = xmlRoot["SerialNumber"].InnerText;
                    }

                    if (xmlRoot["SplitItem"] != null)
                    {
                        this.SplitItem = xmlRoot["SplitItem"].InnerText;
                    }

                }
                catch (Exception)
                {
                }
            }
        }

        public class ItemDetailOption
        {
            public const string __XMLROOTNODENAME = "ItemDetailOption";

            public string ExcludeFromCheck = string.Empty;
            public string CellName = string.Empty;
            public string CellNumber = string.Empty;
            public string ItemName = string.Empty;
            public string ItemNumber = string.Empty;
            public string MajorName = string.Empty;
            public string MajorNumber = string.Empty;
            public string MinorName = string.Empty;
            public string MinorNumber = string.Empty;
            public string ScreenNumber = string.Empty;

            public string Xml
            {
                get
                {
                    return GetXmlData();
                }
                set
                {
                    LoadXmlData(value);
                }
            }

            private string GetXmlData()
            {
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME));
                XmlNode xmlRoot = xmlDoc[__XMLROOTNODENAME];

                return xmlDoc.InnerXml;
            }

            private void LoadXmlData(string xmlData)
            {
                try
                {
                    XmlDocument xmlDoc = new XmlDocument();
                    xmlDoc.InnerXml = xmlData;
                    XmlNode xmlRoot = xmlDoc[__XMLROOTNODENAME];

                    if (xmlRoot == null)
                    {
                        return;
                    }
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// Reply to an order update, carrying a Transaction whose ResponseCode gives the outcome.
        /// Transaction is created on first read, so callers can test ResponseCode without a null
        /// check; a reply without one reads as -1.
        /// </summary>
        public class OrderConfirmation
        {
            public const string __XMLROOTNODENAME = "OrderConfirmation";

            private Transaction _transaction = null;

            public string ResponseText
            {
                get
                {
                    return GetResponseText();
                }
            }

            /// <summary>
            /// Reading this property creates an empty Transaction when none exists, which also
            /// makes GetXmlData write it from then on.
            /// </summary>
            public Transaction Transaction
            {
                get
                {
                    if (_transaction == null)
                    {
                        _transaction = new Transaction();
                    }
                    return _transaction;
                }
                set
                {
                    _transaction = value;
                }
            }

            public string Xml
            {
                get
                {
                    return GetXmlData();
                }
                set
                {
                    LoadXmlData(value);
                }
            }

            public OrderConfirmation()
            {
            }

            public OrderConfirmation(string xmlData)
                : this()
            {
                this.Xml = xmlData;
            }

            /// <summary>
            /// Maps ResponseCode to a message. 0, -1 and any code outside 1 to 47 fall to the
            /// default text.
            /// </summary>
            private string GetResponseText()
            {
                switch (this.Transaction.ResponseCode)
                {
                    case 1: //:Table is busy.
                        return "Table is busy";
                    case 2: //:Could not delete items from check.
                        return "Could not delete items from check";
                    case 3:// :Check # not found.
                        return "Check # not found";
                    case 4: //:Invalid table number.
                        return "Invalid table number";
                    case 5: //:Invalid server number.
                        return "Invalid server number";
                    case 6: //:Item not in food cost.
                        return "Item not in food cost";
                    case 7: //:Currently not implemented.
                        return "Currently not implemented";
                    case 8: //:Master Item not in food cost.
                        return "Master Item not in food cost";
                    case 9: //:Item, Master Item, or ScreenCell Item not found or not in stock.
                        return "Item, Master Item, or ScreenCell Item not found or not in stock";
                    case 10: //:Currently not implemented.
                        return "Currently not implemented";
                    case 11: //:Currently not implemented.
                        return "Currently not implemented";
                    case 12://:Payment Type is invalid.
                        return "Payment Type is invalid";
                    case 13: //:Invalid check # in CheckNumber tag - cancel check.
                        return "Invalid check # in CheckNumber tag - cancel check";
                    case 14: //:Invalid check # in CheckNumber tag - resubmit check.
                        return "Invalid check # in CheckNumber tag - resubmit check";
                    case 15: //:Key not allowed.
                        return "Key not allowed";
                    case 16: //:Card is not valid.
                        return "Card is not valid";
                    case 17: //:Check amount is not equal to total of all payment amounts.
                        return "Check amount is not equal to total of all payment amounts";
                    case 18: //:Currently not implemented.
                        return "Currently not implemented";
                    case 19: //:Currently not implemented.
                        return "Currently not implemented";
                    case 20: //:Store Number not validated.
                        return "Store Number not validated";
                    case 21: //:XML file is malformed.  Cannot load.
                        return "XML file is malformed. Cannot load";
                    case 22: //:XML file is missing a root element.
                        return "XML file is missing a root element";
                    case 23: //:XML file root element does not contain a child element.
                        return "XML file root element does not contain a child element";
                    case 24: //:XML file root element child has no name.
                        return "XML file root element child has no name";
                    case 25: //:XML file root element child is not called Orders.
                        return "XML file root element child is not called Orders";
                    case 26: //:XML file Orders tag has no tags in it.
                        return "XML file Orders tag has no tags in it";
                    case 27: //:Cannot process &lt;PayWithClubAccount&gt;.
                        return "Cannot process <PayWithClubAccount>";
                    case 28: //:Cannot process &lt;PayWithClubAccount&gt; - not a single payment."
                        return "Cannot process <PayWithClubAccount> - not a single payment";
                    case 29: //:Cannot process &lt;PayWithClubAccount&gt; - no payment type in backoffice setup."
                        return "Cannot process <PayWithClubAccount> - no payment type in backoffice setup";
                    case 30: //:Cannot print and pay - check has been separated.
                        return "Cannot print and pay - check has been separated";
                    case 31: //:EnforcePartyCount set and Number In Party beverages do not match.
                        return "EnforcePartyCount set and Number In Party beverages do not match";
                    case 32: //:Table # cannot be transferred to table # in NewTableNumber tag.
                        return "Table # cannot be transferred to table # in NewTableNumber tag";
                    case 33: //:Applied Gratuity number not a valid number.
                        return "Applied Gratuity number not a valid number";
                    case 34: //:Applied Gratuity Amount not valid for this gratuity type.
                        return "Applied Gratuity Amount not valid for this gratuity type";
                    case 35: //:Cannot pay - unactivated gift cards.
                        return "Cannot pay - unactivated gift cards";
                    case 36: //:Delete Serial Number not found in items on check.
                        return "Delete Serial Number not found in items on check";
                    case 37: //:Item of Delete Serial Number could not be deleted from check.
                        return "Item of Delete Serial Number could not be deleted from check";
                    case 38: //:Unused.
                        return "Unused";
                    case 39: //:Unused.
                        return "Unused";
                    case 40: //:Delete Serial Number X not found in items on check.
                        return "Delete Serial Number X not found in items on check";
                    case 41: //:Item of Delete Serial Number X could not be deleted from check."
                        return "Item of Delete Serial Number X could not be deleted from check";
                    case 42: //:Comp Serial Number X not found in items on check.
                        return "Comp Serial Number X not found in items on check";
                    case 43: //:Coupon Serial Number(s) X not found in items on check.
                        return "Coupon Serial Number(s) X not found in items on check";
                    case 44: //:Coupon Serial Number(s) X is marked deleted on check.
                        return "Coupon Serial Number(s) X is marked deleted on check";
                    case 45: //:Coupon Serial Number(s) X is not a major item on check.
                        return "Coupon Serial Number(s) X is not a major item on check";
                    case 46: //:CouponItem X is not a coupon.
                        return "CouponItem X is not a coupon";
                    case 47: //:ScreenCell Item (X,Y) not main item.
                        return "ScreenCell Item (X,Y) not main item";
                    default:
                        return "Unknow Error Code";
                }
            }

            private string GetXmlData()
            {
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME));
                XmlNode xmlRoot = xmlDoc[__XMLROOTNODENAME];

                // Only a Transaction that already exists is written; one created by a read through
                // the property is included.
                if (_transaction != null)
                {
                    xmlRoot.InnerXml += this.Transaction.Xml;
                }

                return xmlDoc.InnerXml;
            }

            /// <summary>
            /// A reply whose root is not OrderConfirmation, or that fails to parse, leaves
            /// Transaction untouched.
            /// </summary>
            private void LoadXmlData(string xmlData)
            {
                try
                {
                    XmlDocument xmlDoc = new XmlDocument();
                    xmlDoc.InnerXml = xmlData;
                    XmlNode xmlRoot = xmlDoc[__XMLROOTNODENAME];

                    if (xmlRoot == null)
                    {
                        return;
                    }

                    // The Transaction is parsed from its own outer XML, so its fields keep their
                    // defaults when the element is absent.
                    if (xmlRoot["Transaction"] != null)
                    {
                        this.Transaction.Xml = xmlRoot["Transaction"].OuterXml;
                    }
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// The payment block of a close request: a PaymentHeader followed by each PaymentDetail in
        /// list order. The header is always written, with an empty Cashier unless one is set.
        /// </summary>
        public class Payment
        {
            public const string __XMLROOTNODENAME = "Payment";

            public PaymentHeader PaymentHeader = new PaymentHeader();
            public List<PaymentDetail> PaymentDetail = new List<PaymentDetail>();

            public string Xml
            {
                get
                {
                    return GetXmlData();
                }
                set
                {
                    LoadXmlData(value);
                }
            }

            private string GetXmlData()
            {
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME));
                XmlNode xmlRoot = xmlDoc[__XMLROOTNODENAME];

                xmlRoot.InnerXml += this.PaymentHeader.Xml;

                foreach (PaymentDetail p in this.PaymentDetail)
                {
                    xmlRoot.InnerXml += p.Xml;
                }

                return xmlDoc.InnerXml;
            }

            private void LoadXmlData(string xmlData)
            {
                try
                {
                    XmlDocument xmlDoc = new XmlDocument();
                    xmlDoc.InnerXml = xmlData;
                    XmlNode xmlRoot = xmlDoc[__XMLROOTNODENAME];

                    if (xmlRoot == null)
                    {
                        return;
                    }

                    if (xmlRoot["PaymentHeader"] != null)
                    {
                        this.PaymentHeader.Xml = xmlRoot["PaymentHeader"].OuterXml;
                    }

                    // Only PaymentDetail elements directly under Payment are read, and each is
                    // appended to the list.
                    foreach (XmlNode xn in xmlRoot.ChildNodes.Cast<XmlNode>().Where(x => x.Name.Equals("PaymentDetail")))
                    {
                        PaymentDetail p = new PaymentDetail();
                        p.Xml = xn.OuterXml;
                        this.PaymentDetail.Add(p);
                    }
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// One tender inside a Payment. CardPayment is created on first read and written only if it
        /// exists, so a cash line that never reads it carries just type, amount and tip. Amounts
        /// are written with two decimals in the invariant culture.
        /// </summary>
        public class PaymentDetail
        {
            public const string __XMLROOTNODENAME = "PaymentDetail";

            private CardPayment _cardPayment = null;

            public CardPayment CardPayment
            {
                get
                {
                    if (_cardPayment == null)
                    {
                        _cardPayment = new CardPayment();
                    }
                    return _cardPayment;
                }
                set
                {
                    _cardPayment = value;
                }
            }

            public string PaymentType = string.Empty;
            public decimal PaymentAmount = 0;

            public decimal PaymentTip = 0;

            public string Xml
            {
                get
                {
                    return GetXmlData();
                }
                set
                {
                    LoadXmlData(value);
                }
            }

            private string GetXmlData()
            {
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME));
                XmlNode xmlRoot = xmlDoc[__XMLROOTNODENAME];

                xmlRoot.AppendChild(xmlDoc.CreateElement("PaymentType")).InnerText = this.PaymentType;
                xmlRoot.AppendChild(xmlDoc.CreateElement("PaymentAmount")).InnerText = this.PaymentAmount.ToString("F", CultureInfo.InvariantCulture);
                xmlRoot.AppendChild(xmlDoc.CreateElement("PaymentTip")).InnerText = this.PaymentTip.ToString("F", CultureInfo.InvariantCulture);

                // The card part is appended after the three plain fields, so it always comes last
                // inside PaymentDetail.
                if (_cardPayment != null)
                {
                    xmlRoot.InnerXml += this.CardPayment.Xml;
                }

                return xmlDoc.InnerXml;
            }

            /// <summary>
            /// Loads type, amount and tip only; amounts are parsed with the invariant culture, and
            /// text that does not parse becomes 0.
            /// </summary>
            private void LoadXmlData(string xmlData)
            {
                try
                {
                    XmlDocument xmlDoc = new XmlDocument();
                    xmlDoc.InnerXml = xmlData;
                    XmlNode xmlRoot = xmlDoc[__XMLROOTNODENAME];

                    if (xmlRoot == null)
                    {
                        return;
                    }

                    if (xmlRoot["PaymentType"] != null)
                    {
                        this.PaymentType = xmlRoot["PaymentType"].InnerText;
                    }

                    if (xmlRoot["PaymentAmount"] != null)
                    {
                        decimal dAmount = 0;
                        decimal.TryParse(xmlRoot["PaymentAmount"].InnerText, NumberStyles.Any, CultureInfo.InvariantCulture, out dAmount);
                        this.PaymentAmount = dAmount;
                    }

                    if (xmlRoot["PaymentTip"] != null)
                    {
                        decimal dTip = 0;
                        decimal.TryParse(xmlRoot["PaymentTip"].InnerText, NumberStyles.Any, CultureInfo.InvariantCulture, out dTip);
                        this.PaymentTip = dTip;
                    }
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// Header of a Payment block holding only the cashier.
        /// </summary>
        public class PaymentHeader
        {
            public const string __XMLROOTNODENAME = "PaymentHeader";

            public string Cashier = string.Empty;

            public string Xml
            {
                get
                {
                    return GetXmlData();
                }
                set
                {
                    LoadXmlData(value);
                }
            }

            private string GetXmlData()
            {
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME));
                XmlNode xmlRoot = xmlDoc[__XMLROOTNODENAME];

                xmlRoot.AppendChild(xmlDoc.CreateElement("Cashier"));
                // Cashier is written even when empty, giving an empty Cashier element.
                xmlRoot["Cashier"].InnerText = this.Cashier;

                return "<" + __XMLROOTNODENAME + ">" + xmlRoot.InnerXml + "</" + __XMLROOTNODENAME + ">";
            }

            private void LoadXmlData(string xmlData)
            {
                try
                {
                    XmlDocument xmlDoc = new XmlDocument();
                    xmlDoc.InnerXml = xmlData;
                    XmlNode xmlRoot = xmlDoc[__XMLROOTNODENAME];

                    if (xmlRoot == null)
                    {
                        return;
                    }

                    if (xmlRoot["Cashier"] != null)
                    {
                        this.Cashier = xmlRoot["Cashier"].InnerText;
                    }
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// Result section of an order confirmation. ResponseCode starts at -1, which
        /// ParseCheckPaymentResponse treats as an error, so a reply without a code does not count
        /// as success. Of the remaining fields, only CheckNumber and ReferenceNumber are read
        /// elsewhere in this class.
        /// </summary>
        public class Transaction
        {
            public const string __XMLROOTNODENAME = "Transaction";

            public decimal CheckDiscount = 0;
            public decimal CheckGratuity = 0;
            public string CheckNumber = string.Empty;
            public decimal CheckServiceCharge = 0;
            public decimal CheckSubTotal = 0;
            public decimal CheckTax1 = 0;
            public decimal CheckTax2 = 0;
            public decimal CheckTax3 = 0;
            public decimal CheckTax4 = 0;
            /// <summary>
            /// -1 is the value left when no ResponseCode element was read; 0 means the POS reported
            /// success.
            /// </summary>
            public int ResponseCode = -1;
            public string ReferenceNumber = string.Empty;

            public string Xml
            {
                get
                {
                    return GetXmlData();
                }
                set
                {
                    LoadXmlData(value);
                }
            }

            /// <summary>
            /// Amounts and ResponseCode are written only when above zero, so a code of 0 or -1 is
            /// left out, as are zero amounts.
            /// </summary>
            private string GetXmlData()
            {
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME));
                XmlNode xmlRoot = xmlDoc[__XMLROOTNODENAME];

                if (CheckDiscount > 0)
                {
                    xmlRoot.AppendChild(xmlDoc.CreateElement("CheckDiscount")).InnerText = this.CheckDiscount.ToString("F", CultureInfo.InvariantCulture);
                }

                if (CheckGratuity > 0)
                {
                    xmlRoot.AppendChild(xmlDoc.CreateElement("CheckGratuity")).InnerText = this.CheckGratuity.ToString("F", CultureInfo.InvariantCulture);
                }

                if (!string.IsNullOrWhiteSpace(this.CheckNumber))
                {
                    xmlRoot.AppendChild(xmlDoc.CreateElement("CheckNumber")).InnerText = this.CheckNumber;
                }

                if (CheckServiceCharge > 0)
                {
                    xmlRoot.AppendChild(xmlDoc.CreateElement("CheckServiceCharge")).InnerText = this.CheckServiceCharge.ToString("F", CultureInfo.InvariantCulture);
                }

                if (CheckSubTotal > 0)
                {
                    xmlRoot.AppendChild(xmlDoc.CreateElement("CheckSubTotal")).InnerText = this.CheckSubTotal.ToString("F", CultureInfo.InvariantCulture);
                }

                if (CheckTax1 > 0)
                {
                    xmlRoot.AppendChild(xmlDoc.CreateElement("CheckTax1")).InnerText = this.CheckTax1.ToString("F", CultureInfo.InvariantCulture);
                }

                if (CheckTax2 > 0)
                {
                    xmlRoot.AppendChild(xmlDoc.CreateElement("CheckTax2")).InnerText = this.CheckTax2.ToString("F", CultureInfo.InvariantCulture);
                }

                if (CheckTax3 > 0)
                {
                    xmlRoot.AppendChild(xmlDoc.CreateElement("CheckTax3")).InnerText = this.CheckTax3.ToString("F", CultureInfo.InvariantCulture);
                }

                if (CheckTax4 > 0)
                {
                    xmlRoot.AppendChild(xmlDoc.CreateElement("CheckTax4")).InnerText = this.CheckTax4.ToString("F", CultureInfo.InvariantCulture);
                }

                // Because only positive codes are written, a success code of 0 would not
                // round-trip through this XML.
                if (ResponseCode > 0)
                {
                    xmlRoot.AppendChild(xmlDoc.CreateElement("ResponseCode")).InnerText = this.ResponseCode.ToString();
                }

                if (!string.IsNullOrWhiteSpace(this.ReferenceNumber))
                {
                    xmlRoot.AppendChild(xmlDoc.CreateElement("ReferenceNumber")).InnerText = this.ReferenceNumber;
                }

                return xmlDoc.InnerXml;
            }

            /// <summary>
            /// Amounts here are parsed with the current culture. A present but non-numeric value
            /// becomes 0, because TryParse writes 0 on failure.
            /// </summary>
            private void LoadXmlData(string xmlData)
            {
                try
                {
                    XmlDocument xmlDoc = new XmlDocument();
                    xmlDoc.InnerXml = xmlData;
                    XmlNode xmlRoot = xmlDoc[__XMLROOTNODENAME];

                    if (xmlRoot == null)
                    {
                        return;
                    }

                    if (xmlRoot["CheckDiscount"] != null)
                    {
                        decimal.TryParse(xmlRoot["CheckDiscount"].InnerText, out CheckDiscount);
                    }

                    if (xmlRoot["CheckGratuity"] != null)
                    {
                        decimal.TryParse(xmlRoot["CheckGratuity"].InnerText, out CheckGratuity);
                    }

                    if (xmlRoot["CheckNumber"] != null)
                    {
                        this.CheckNumber = xmlRoot["CheckNumber"].InnerText;
                    }

                    if (xmlRoot["CheckServiceCharge"] != null)
                    {
                        decimal.TryParse(xmlRoot["CheckServiceCharge"].InnerText, out CheckServiceCharge);
                    }

                    if (xmlRoot["CheckSubTotal"] != null)
                    {
                        decimal.TryParse(xmlRoot["CheckSubTotal"].InnerText, out CheckSubTotal);
                    }

                    if (xmlRoot["CheckTax1"] != null)
                    {
                        decimal.TryParse(xmlRoot["CheckTax1"].InnerText, out CheckTax1);
                    }

                    if (xmlRoot["CheckTax2"] != null)
                    {
                        decimal.TryParse(xmlRoot["CheckTax2"].InnerText, out CheckTax2);
                    }

                    if (xmlRoot["CheckTax3"] != null)
                    {
                        decimal.TryParse(xmlRoot["CheckTax3"].InnerText, out CheckTax3);
                    }

                    if (xmlRoot["CheckTax4"] != null)
                    {
                        decimal.TryParse(xmlRoot["CheckTax4"].InnerText, out CheckTax4);
                    }

                    if (xmlRoot["ReferenceNumber"] != null)
                    {
                        this.ReferenceNumber = xmlRoot["ReferenceNumber"].InnerText;
                    }

                    if (xmlRoot["ResponseCode"] != null)
                    {
                        // A ResponseCode element whose text does not parse therefore reads as 0;
                        // only a missing element keeps -1.
                        int.TryParse(xmlRoot["ResponseCode"].InnerText, out ResponseCode);
                    }
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// Body of an order-update request. Check, CreditCardAuth and Payment are created on first
        /// read and written only once created, so merely reading one adds its element to the
        /// request. Elements appear in this order: AutoReprintCheckCopies, CheckNumber, ErrorLevel,
        /// Function, GuestCheckCopies, ReferenceNumber, then Check, CreditCardAuth and Payment.
        /// </summary>
        public class UpdateOrder
        {
            public const string __XMLROOTNODENAME = "UpdateOrder";

            /// <summary>
            /// Static, so one value is written into every order update in the process; nothing in
            /// this class changes it from 0.
            /// </summary>
            public static int AutoReprintCheckCopies = 0;

            private Check _check = null;
            private CreditCardAuth _creditCardAuth = null;
            private Payment _payment = null;

            public string CheckNumber = string.Empty;
            public string ErrorLevel = string.Empty;
            public string Function = string.Empty;
            public int GuestCheckCopies = 0;
            public string ReferenceNumber = string.Empty;

            public Check Check
            {
                get
                {
                    if (_check == null)
                    {
                        _check = new Check();
                    }
                    return _check;
                }
                set
                {
                    _check = value;
                }
            }

            public CreditCardAuth CreditCardAuth
            {
                get
                {
                    if (_creditCardAuth == null)
                    {
                        _creditCardAuth = new CreditCardAuth();
                    }
                    return _creditCardAuth;
                }
                set
                {
                    _creditCardAuth = value;
                }
            }

            public Payment Payment
            {
                get
                {
                    if (_payment == null)
                    {
                        _payment = new Payment();
                    }
                    return _payment;
                }
                set
                {
                    _payment = value;
                }
            }

            public string Xml
            {
                get
                {
                    return GetXmlData();
                }
                set
                {
                    LoadXmlData(value);
                }
            }

            private string GetXmlData()
            {
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME));
                XmlNode xmlRoot = xmlDoc[__XMLROOTNODENAME];

                // AutoReprintCheckCopies and GuestCheckCopies are always written, even at 0; the
                // string fields only when non-blank.
                xmlRoot.AppendChild(xmlDoc.CreateElement("AutoReprintCheckCopies")).InnerText = AutoReprintCheckCopies.ToString();

                if (!string.IsNullOrWhiteSpace(this.CheckNumber))
                {
                    xmlRoot.AppendChild(xmlDoc.CreateElement("CheckNumber")).InnerText = this.CheckNumber;
                }

                if (!string.IsNullOrWhiteSpace(this.ErrorLevel))
                {
                    xmlRoot.AppendChild(xmlDoc.CreateElement("ErrorLevel")).InnerText = this.ErrorLevel;
                }

                if (!string.IsNullOrWhiteSpace(this.Function))
                {
                    xmlRoot.AppendChild(xmlDoc.CreateElement("Function")).InnerText = this.Function;
                }

                xmlRoot.AppendChild(xmlDoc.CreateElement("GuestCheckCopies")).InnerText = this.GuestCheckCopies.ToString();

                if (!string.IsNullOrWhiteSpace(this.ReferenceNumber))
                {
                    xmlRoot.AppendChild(xmlDoc.CreateElement("ReferenceNumber")).InnerText = this.ReferenceNumber;
                }

                // Each sub-object's XML is appended in turn, re-parsing the content each time, so
                // each must produce a well-formed element.
                if (_check != null)
                {
                    xmlRoot.InnerXml += this.Check.Xml;
                }

                if (_creditCardAuth != null)
                {
                    xmlRoot.InnerXml += this.CreditCardAuth.Xml;
                }

                if (_payment != null)
                {
                    xmlRoot.InnerXml += this.Payment.Xml;
                }

                return xmlDoc.InnerXml;
            }

            private void LoadXmlData(string xmlData)
            {
                try
                {
                    XmlDocument xmlDoc = new XmlDocument();
                    xmlDoc.InnerXml = xmlData;
                    XmlNode xmlRoot = xmlDoc[__XMLROOTNODENAME];

                    if (xmlRoot == null)
                    {
                        return;
                    }
                }
                catch (Exception)
                {
                }
            }
        }
    }
}
