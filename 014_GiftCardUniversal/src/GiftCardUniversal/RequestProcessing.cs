using ca.renvolia.platforms.promo;
using GiftCardUniversal.Properties;
using ZenbeVia;
using System;
using System.Linq;
using System.Net.Http;
using System.ServiceModel;
using System.ServiceModel.Channels;

namespace GiftCardUniversal
{
    partial class RequestProcessing
    {
        #region Public methods

        /// <summary>
        /// Initializes the request data procesing
        /// </summary>
        public RequestProcessing(string renvoliaCardNumberConversionPrefix)
        {
            _renvoliaCardNumberConversionPrefix = renvoliaCardNumberConversionPrefix;
        }

        /// <summary>
        /// Processes the XmlMessage from the client and returns an XmlReturnMessage response back
        /// </summary>
        /// <param name="Parameters">The XmlMessage from the client</param>
        /// <returns>The XmlReturnMessage data</returns>
        public string ProcessMessage(string Parameters)
        {
            try
            {
                // Fills _processorRequest from the client XML; a failure here falls to the catch
                // below and is reported as response code -1 with the exception message.
                _processorRequest.DeSerializeXMLRequest(Parameters);

                // Replaced the card data since the function calls still reference the Gift CardData
                _processorResponse.CardType         = "GIFT";
                _processorResponse.CardTypePT       = "GIFT";

                //Check if the account number is verbally defined in the call
                if (_processorRequest.AccountNumber.Length <= 2 && (_processorRequest.Action != "90" && _processorRequest.Action != "91"))
                {
                    _processorResponse.ResponseCode = "10005";
                }
                else
                {
                    #region Card conversion

                    // create the card number conversion since not all tranasctions are processed through Renvolia but all types are
                    // to identify correctly we will prefix the card number with 00 to make it easier and avoid confusion on the host
                    if (_renvoliaCardNumberConversionPrefix.Trim().Length > 0 && _processorRequest.AccountNumber.StartsWith(_renvoliaCardNumberConversionPrefix))
                    {
                        // Example: with prefix "6" and account "6123", the host receives "006123".
                        _processorRequest.AccountNumber = "00" + _processorRequest.AccountNumber;
                        _cardNumberConversionApplied = true;
                    }

                    #endregion

                    //Call transactions outright based on action parameter
                    switch (_processorRequest.Action)
                    {
                        case "33":
                            Activate();
                            break;

                        case "00":
                        case "01":
                        case "80":
                            Fund();
                            break;

                        case "10":
                        case "11":
                        case "81":
                            Redeem();
                            break;

                        case "30":
                            VoidTrans();
                            break;

                        case "20":
                            Balance();
                            break;

                        case "50":
                            Reversal();
                            break;

                        case "40":
                            CommitTrans();
                            break;

                        case "21":
                            TransInq();
                            break;

                        case "90":
                            GiftCards_Order();
                            break;

                        case "91":
                            GiftCards_OrderCommit();
                            break;

                        case "17":
                            RedeemPreauth();
                            break;

                        case "18":
                            RedeemPreauthCommit();
                            break;

                        case "19":
                            RedeemPreauthCancel();
                            break;

                        default:
                            _processorResponse.ResponseCode = "-1";
                            _processorResponse.Verbiage = "Unsupported functionality: " + _processorRequest.Action;
                            break;
                    }
                }
            }
            catch (System.TimeoutException)
            {
                _processorResponse.ResponseCode = "-2";
                _processorResponse.Verbiage = "Transaction request timed out";
            }
            catch (Exception e)
            {
                _processorResponse.ResponseCode = "-1";
                _processorResponse.Verbiage = e.Message;
            }

            // Ensure that the reported card type is gift card
            _processorResponse.CardType = "GIFT";
            _processorResponse.CardTypePT = "GIFT";

            // The reply is serialized on every path, including errors, so the client always gets a
            // formatted message.
            return WriteTransResult();
        }

        #endregion

        #region Processing methods

        /// <summary>
        /// Activates a new card prior to funding
        /// </summary>
        private void Activate()
        {
            GiftCardRequest giftCardRequest = CreateGiftCardRequest(GiftCardRequest.TransactionTypes.ACTIVATE);
            GiftCardResponse giftCardResult = Program.WebAPIClient.ProcessRequest(giftCardRequest);
            ParseResponse(giftCardResult);
        }

        /// <summary>
        /// Executes the Get Balance on the cards
        /// </summary>
        private void Balance()
        {
            GiftCardRequest giftCardRequest = CreateGiftCardRequest(GiftCardRequest.TransactionTypes.BALANCE);
            GiftCardResponse giftCardResult = null;

            giftCardResult = Program.WebAPIClient.ProcessRequest(giftCardRequest);
            ParseResponse(giftCardResult);
        }

        /// <summary>
        /// Executes the Commit Transaction
        /// </summary>
        private void CommitTrans()
        {
            GiftCardRequest giftCardRequest = CreateGiftCardRequest(GiftCardRequest.TransactionTypes.COMMIT);
            GiftCardResponse giftCardResult = Program.WebAPIClient.ProcessRequest(giftCardRequest);
            ParseResponse(giftCardResult);
        }

        /// <summary>
        /// Creates a Gift Card SDK request from the processor request format
        /// </summary>
        /// <param name="transType">The transaction request type equivalent to the SDK type</param>
        private GiftCardRequest CreateGiftCardRequest(GiftCardRequest.TransactionTypes transType)
        {
            GiftCardRequest giftCardRequest = new GiftCardRequest()
            {
                TransactionType = transType
            };
            int transAmount = 0;

            //Try to parse the amount into a whole number, 123400 = $1234 or try to determine if it has a decimal place 1234.00 = $1234
            if (int.TryParse(_processorRequest.Amount, out transAmount))
                giftCardRequest.Amount = transAmount;

            double transDblAmount = 0.0;

            if (!int.TryParse(_processorRequest.Amount, out transAmount) && double.TryParse(_processorRequest.Amount, out transDblAmount))
                giftCardRequest.Amount = Convert.ToInt32(transDblAmount * 100);
            

            giftCardRequest.CardNumber = _processorRequest.AccountNumber;
            giftCardRequest.CashierId = _processorRequest.Cashier;
            giftCardRequest.ClientId = Program.ClientId;
            giftCardRequest.Currency = _processorRequest.CurrencyCode;
            // A reversal sends the original POS transaction number as the invoice, and every other
            // type sends the current one.
            if (transType == GiftCardRequest.TransactionTypes.REVERSAL)
            {
                giftCardRequest.InvoiceNumber = _processorRequest.POSTransNoOriginal;
            }
            else
            {
                giftCardRequest.InvoiceNumber = _processorRequest.POSTransNo;
            }
            giftCardRequest.LocationId = _processorRequest.LocID;
            giftCardRequest.Memo = _processorRequest.Memo;
            giftCardRequest.OriginalAuthCode = _processorRequest.OriginalAuthCode;
            giftCardRequest.OriginalInvoiceNumber = _processorRequest.OriginalInvoiceNumber;
            giftCardRequest.OriginalPOSTransId = _processorRequest.POSTransNoOriginal;
            giftCardRequest.OriginalTransRef = _processorRequest.VoidTransID;
            giftCardRequest.RegisterId = _processorRequest.RegID;
            // MessageIdentifier is used for both POSTransId and TransRef.
            giftCardRequest.POSTransId = _processorRequest.MessageIdentifier;
            giftCardRequest.TransRef = _processorRequest.MessageIdentifier;
            giftCardRequest.VoidTransId = _processorRequest.VoidTransID;

            SERVICEPROVIDERS serviceProvider;

            // The service provider is set only when CardType exactly names a SERVICEPROVIDERS
            // value; otherwise the request keeps its default provider.
            if (!string.IsNullOrWhiteSpace(_processorRequest.CardType) && 
                Enum.TryParse(_processorRequest.CardType, out serviceProvider))
            {
                giftCardRequest.ServiceProvider = serviceProvider;
            }

            return giftCardRequest;
        }

        /// <summary>
        /// Call the funding or issue the gift card it is a new load with a specified amount of funds and no pre-existing trasnaction
        /// </summary>
        private void Fund()
        {
            GiftCardRequest giftCardRequest = CreateGiftCardRequest(GiftCardRequest.TransactionTypes.FUND);
            GiftCardResponse giftCardResult = Program.WebAPIClient.ProcessRequest(giftCardRequest);
            ParseResponse(giftCardResult);
        }

        /// <summary>
        /// Commits a gift card order after it has been processed by the client software
        /// </summary>
        private void GiftCards_OrderCommit()
        {
            GiftCardRequest giftCardRequest = CreateGiftPromoCardOrder();
            GiftCardResponse giftCardResult = Program.WebAPIClient.ProcessRequest(giftCardRequest);
            ParseResponse(giftCardResult);
        }

        /// <summary>
        /// Parses the response from the SDK and sets the generic response parms 
        /// </summary>
        /// <param name="response">The exceptance code from the response from the SDK</param>
        private void ParseResponse(GiftCardResponse response)
        {
            // Any non-zero host code returns early with only the code and detail, leaving the
            // balance, amounts and receipts unset.
            if (response.ResponseCode != 0)
            {
                _processorResponse.ResponseCode = response.ResponseCode.ToString();
                _processorResponse.Verbiage = response.ResponseDetail;
                return;
            }

            _processorResponse.CardBalance                  = response.Balance.ToString();
            _processorResponse.CardType                     = "GIFT";
            _processorResponse.CardTypePT                   = "GIFT";
            _processorResponse.HostCardType                 = "GIFT";
            _processorResponse.InvoiceNo                    = response.InvoiceNumber;
            _processorResponse.ApprovedAmount               = response.ApprovedAmount.ToString();
            // When the host gives no auth code, the host transaction ID is reported in its place.
            _processorResponse.AuthCode                     = (!string.IsNullOrWhiteSpace(response.AuthCode)) ? response.AuthCode : response.TransID;
            _processorResponse.ResponseCode                 = ((int)response.ResponseCode).ToString();
            // Date and time come from the local clock when the reply is parsed, not from the host
            // response.
            _processorResponse.TransDate                    = DateTime.Today.ToShortDateString();
            _processorResponse.TransTime                    = DateTime.Now.ToShortTimeString();

            _processorResponse.TerminalReceipt = response.Receipt;
            _processorResponse.MerchantReceipt = response.Receipt;
        }

        /// <summary>
        /// Redeems the gift card for a specified amount from the card balance
        /// </summary>
        private void Redeem()
        {
            GiftCardRequest giftCardRequest = CreateGiftCardRequest(GiftCardRequest.TransactionTypes.REDEEM);
            GiftCardResponse giftCardResult = Program.WebAPIClient.ProcessRequest(giftCardRequest);
            ParseResponse(giftCardResult);
        }

        /// <summary>
        /// Pre-authorizes a redeem on the gift card
        /// </summary>
        private void RedeemPreauth()
        {
            GiftCardRequest giftCardRequest = CreateGiftCardRequest(GiftCardRequest.TransactionTypes.PREAUTH);
            GiftCardResponse giftCardResult = Program.WebAPIClient.ProcessRequest(giftCardRequest);
            ParseResponse(giftCardResult);
        }

        /// <summary>
        /// Calls commits a preauth redeein
        /// </summary>
        private void RedeemPreauthCommit()
        {
            GiftCardRequest giftCardRequest = CreateGiftCardRequest(GiftCardRequest.TransactionTypes.COMMIT);
            GiftCardResponse giftCardResult = Program.WebAPIClient.ProcessRequest(giftCardRequest);
            ParseResponse(giftCardResult);
        }

        /// <summary>
        /// Cancels a pre-auth redeem, will void an existing pre-auth 
        /// </summary>
        private void RedeemPreauthCancel()
        {
            // A pre-auth cancel is sent as VOID, while action 30 (VoidTrans) sends REVERSAL.
            GiftCardRequest giftCardRequest = CreateGiftCardRequest(GiftCardRequest.TransactionTypes.VOID);
            GiftCardResponse giftCardResult = Program.WebAPIClient.ProcessRequest(giftCardRequest);
            ParseResponse(giftCardResult);
        }

        /// <summary>
        /// Peforms a reversal on a transaction
        /// </summary>
        private void Reversal()
        {
            GiftCardRequest giftCardRequest = CreateGiftCardRequest(GiftCardRequest.TransactionTypes.REVERSAL);
            GiftCardResponse giftCardResult = Program.WebAPIClient.ProcessRequest(giftCardRequest);
            ParseResponse(giftCardResult);
        }

        /// <summary>
        /// Requests an inquiry of the transaction history from the server
        /// </summary>
        private void TransInq()
        {
            GiftCardRequest giftCardRequest = CreateGiftCardRequest(GiftCardRequest.TransactionTypes.TRANSACTION_HISTORY);
            GiftCardResponse giftCardResult = null;

            // History lookups send the client register ID in place of RegID and also set the card
            // number as the target account.
            giftCardRequest.RegisterId = _processorRequest.ClientRegisterID;
            giftCardRequest.TargetAccountNumber = _processorRequest.AccountNumber;

            giftCardResult = Program.WebAPIClient.ProcessRequest(giftCardRequest);

            if (giftCardResult.ResponseCode != 0)
            {
                ParseResponse(giftCardResult);
                return;
            }

            // Each history record becomes one transRec element. The amount goes from cents to
            // currency, so 1250 becomes 12.5, and IsVoided is written as 1 or 0.
            string transList = String.Concat(giftCardResult.TransactionHistory.Select(
                trans => String.Format("<transRec transLoc=\"{0} \" transReg=\"{1}\" transNo=\"{2}\" ", trans.LocationId, trans.RegisterId, trans.POSTransId) +
                         String.Format("transCsh=\"{0}\" transAmt=\"{1}\" ", trans.CashierId, Convert.ToDouble(trans.Amount) / 100) +
                         String.Format("transDtTm=\"{0}\" transVoided=\"{1}\"/>", trans.TransDate.ToString("yyyy-MM-dd HH:mm:ss zzz"), Convert.ToInt32(trans.IsVoided))
           ));

            // The response code is set to 0 once the host response code is zero, and the
            // history XML is returned in Verbiage.
            _processorResponse.ResponseCode = "0";
            _processorResponse.CardBalance  = giftCardResult.Balance.ToString();
            _processorResponse.Verbiage     = string.Format("<TransHistory>{0}</TransHistory>", transList);
        }

        /// <summary>
        /// Calls the void transaction to destroy a host transction of incomplete state
        /// </summary>
        private void VoidTrans()
        {
            GiftCardRequest giftCardRequest = CreateGiftCardRequest(GiftCardRequest.TransactionTypes.REVERSAL);
            GiftCardResponse giftCardResult = Program.WebAPIClient.ProcessRequest(giftCardRequest);
            ParseResponse(giftCardResult);
        }

        #endregion

        #region Private methods

        /// <summary>
        /// Writes the transaction result out from the Processor response object
        /// </summary>
        /// <returns>An XmlMessageReturn string containing an XML formatted response back to the client</returns>
        private string WriteTransResult()
        {   
            return _processorResponse.SerializeResponse();
        }

        #endregion

        #region Private variables
        
        /// <summary>
        /// Determines if the card number conversion was applied
        /// </summary>
        private bool _cardNumberConversionApplied = false;
        /// <summary>
        /// Encapsulates the request message in the processor format
        /// </summary>
        private ProcessorRequestParam _processorRequest = new ProcessorRequestParam();
        /// <summary>
        /// Encapsulates the response message in the processor format
        /// </summary>
        private ProcessorResponseParam _processorResponse = new ProcessorResponseParam();
        /// <summary>
        /// The prefix to be used for card number conversion for legacy acceptance mapping of card numbers
        /// </summary>
        private string _renvoliaCardNumberConversionPrefix = string.Empty;

        #endregion
    }
}
