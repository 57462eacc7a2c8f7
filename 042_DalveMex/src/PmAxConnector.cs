/*
 * Translates payment SDK requests into card purchase, refund and void calls on a clsIxtaLin
 * client, then turns the client's reply back into SDK response properties. Authorize, Refund and
 * Void follow one path. Each reads the amount and transaction fields from the request properties,
 * gets host IP, port, location and cashier through GetRenvoliaSettings, and converts the amount to
 * whole cents. It then makes one terminal call, reads TransRespCode and builds either an approved
 * or a declined property set. GetMerchantAccountPropertyMetadata publishes the merchant account
 * settings with their defaults, and ValidateMerchantAccount checks their values when they are
 * saved.
 */
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System;
using System.Globalization;
using Microsoft.Dynamics.Retail.PaymentSDK;
using Microsoft.Dynamics.Retail.PaymentSDK.Constants;
using Microsoft.Dynamics.Retail.Diagnostics;
using IxtaLin;

namespace DalveMex
{
    /// <summary>
    /// Payment processor exported through MEF that sends card purchases, refunds and voids to the
    /// terminal server through clsIxtaLin. Each call builds its own clsIxtaLin from the merchant
    /// account settings, so no connection state is kept between calls.
    /// </summary>
    [Serializable]
    [Export(typeof(IPaymentProcessor))]
    class PmAxConnector : MirenoTenderProcessor, IPaymentProcessor
    {
        //-----------------------------------------------------------------------------------------
        // Provides a list of properties that need to be stored but NOT shared among other terminals.
        // Note: The name of your assembly is a mandatory field and cannot be omitted from the list.
        readonly ArrayList merchantAccountPropertiesArray = new ArrayList
        {
            (string) MerchantAccountProperties.AssemblyName
            ,"HostIP"
            ,"HostPort"
            ,"HostLoc"
            ,"Cashier"
        };

        /// <summary>
        /// Property names under the MerchantAccount namespace. The same strings appear in
        /// merchantAccountPropertiesArray, in the metadata and in the lookups of
        /// GetRenvoliaSettings and ValidateMerchantAccount, so renaming one means changing every
        /// use, or stored settings stop matching the lookups.
        /// </summary>
        private const string MIRENO_SVR_IP_NAME    = "HostIP";     //Merchant account processor property ID
        private const string MIRENO_SVR_PORT_NAME  = "HostPort";   //Merchant account processor property ID
        private const string MIRENO_LOCATION_NAME  = "HostLoc";    //Merchant account processor property ID
        private const string MIRENO_CASHIER_NAME   = "Cashier";    //Merchant account processor property ID
        /// <summary>
        /// Display labels shown beside each setting by GetMerchantAccountPropertyMetadata. The
        /// required/optional wording is only text: what is actually enforced comes from
        /// GetRenvoliaSettings, which needs IP, a nonzero port and location but lets Cashier be
        /// empty.
        /// </summary>
        private const string MIRENO_SVR_IP_TXT     = "Host IP (required)";
        private const string MIRENO_SVR_PORT_TXT   = "Host Port (required)";
        private const string MIRENO_LOCATION_TXT   = "Host Location (required)";
        private const string MIRENO_CASHIER_TXT    = "Operator/Cashier# (optional)";

        //Get metadata to set property values for your primary key
        public Response GetMerchantAccountPropertyMetadata(Request request)
        {
            // Builds the settings list for a merchant account: the assembly name first, then host
            // IP, port, location and cashier, each with a default value. The list is assigned to
            // response.Properties only after all five entries are added.
            NetTracer.Information("GetMerchantAccountPropertyMetadata Started");
            var response = new Response();
            response.Locale = request.Locale;
            response.Properties = null;
            List<PaymentError> errors = new List<PaymentError>();
            List<PaymentProperty> properties = new List<PaymentProperty>();

            if (request != null)
            {
                PaymentProperty serviceProperty = null;

                //Required: Provide the name of the assembly
                serviceProperty = new PaymentProperty(
                    GenericNamespace.MerchantAccount,
                    MerchantAccountProperties.AssemblyName,
                    this.GetType().FullName);
                // The fourth argument is true here and false for the four settings that follow.
                // The value is the full type name of this class, taken at run time, so renaming
                // the namespace or class changes what gets stored for the account.
                serviceProperty.SetMetadata(
                    "Assembly Name:",
                    "The assembly name of the test provider",
                    false, true, 0);
                properties.Add(serviceProperty);

                //Optional: User defined property
                serviceProperty = new PaymentProperty(
                GenericNamespace.MerchantAccount,
                MIRENO_SVR_IP_NAME, "127.0.0.1");
                // These defaults are what a new merchant account starts with. The final integers 1
                // to 4 continue from the 0 used for the assembly name, giving one distinct number
                // per setting.
                serviceProperty.SetMetadata(
                    MIRENO_SVR_IP_TXT,
                    "The IP address of the service provider",
                    false, false, 1);
                properties.Add(serviceProperty);

                serviceProperty = new PaymentProperty(
                GenericNamespace.MerchantAccount,
                MIRENO_SVR_PORT_NAME, "32000");
                // The port default is stored as text. GetRenvoliaSettings parses it with
                // Int32.TryParse, so any default must stay a plain decimal number.
                serviceProperty.SetMetadata(
                    MIRENO_SVR_PORT_TXT,
                    "The Server port of the service provider",
                    false, false, 2);
                properties.Add(serviceProperty);

                serviceProperty = new PaymentProperty(
                GenericNamespace.MerchantAccount,
                MIRENO_LOCATION_NAME, "0000");
                // The location default 0000 is a nonempty string, so an account left unchanged
                // still passes the location checks in GetRenvoliaSettings and
                // ValidateMerchantAccount.
                serviceProperty.SetMetadata(
                    MIRENO_LOCATION_TXT,
                    "The location of the service provider",
                    false, false, 3);
                properties.Add(serviceProperty);

                serviceProperty = new PaymentProperty(
                GenericNamespace.MerchantAccount,
                MIRENO_CASHIER_NAME, "");
                // An empty cashier is allowed: Authorize, Refund and Void send NA in its place.
                serviceProperty.SetMetadata(
                    MIRENO_CASHIER_TXT,
                    "The operator/cashier number to use when sending request the service provider",
                    false, false, 4);
                properties.Add(serviceProperty);

                // The SDK receives the five settings in the order they were added above.
                response.Properties = properties.ToArray();
            }
            else
            {
                NetTracer.Error("Request object is null");
                errors.Add(new PaymentError(ErrorCode.InvalidRequest, "Invalid Request"));
            }

            // Errors is set only when something was collected, so a successful call leaves it
            // unset.
            if (errors.Count > 0)
            {
                NetTracer.Error("Errors have be found!");
                response.Errors = errors.ToArray();
            }
            NetTracer.Information("Completed");
            return response;
        }

        public Response Authorize(Request request, PaymentProperty[] requiredInteractionProperties)
        {
            // Charges the card for amount plus cash back in one purchase call. An early exit for a
            // missing amount or incomplete host settings returns a response with only Errors set
            // and no Properties, and no terminal call is made.
            NetTracer.Information("Authorize Started");
            Response response = new Response();
            response.Locale = request.Locale;
            response.Properties = null;
            List<PaymentError> errors = new List<PaymentError>();
            List<PaymentProperty> innerProperties = new List<PaymentProperty>();
            List<PaymentProperty> responseProperties = new List<PaymentProperty>();
            PaymentProperty tempProperty = null;

            // Validate request
            if (request == null)
            {
                NetTracer.Error("Request object is null");
                errors.Add(new PaymentError(ErrorCode.InvalidRequest, "Invalid Request"));
                response.Errors = errors.ToArray();
                NetTracer.Information("Authorization completed with error");
                return response;
            }

            // Convert properties to hashtable
            Hashtable requestPropertyTable = null;
            // The lookups below go through this table, keyed by namespace and name, so each read
            // does not depend on the order of properties in the request.
            requestPropertyTable = PaymentProperty.ConvertToHashtable(request.Properties);

            // Retrieve transaction amount
            decimal amount = 0;
            // Amount is the only transaction field Authorize insists on. The reads below ignore
            // the returned flag, so a missing currency, terminal ID, voice code or cash back does
            // not stop the purchase.
            if (!PaymentProperty.GetPropertyValue(requestPropertyTable, GenericNamespace.TransactionData,
                TransactionDataProperties.Amount, out amount))
            {
                NetTracer.Error("Missing TransactionData.Amount property");
                errors.Add(new PaymentError(ErrorCode.InvalidRequest, "Invalid Amount"));
                response.Errors = errors.ToArray();
                return response;
            }

            // Retrieve voice authorization code
            string paylinqVoiceAuthCode = string.Empty;
            // The voice authorization code is not sent to the terminal. It is only echoed back in
            // the approved response, and only when nonempty.
            PaymentProperty.GetPropertyValue(requestPropertyTable, GenericNamespace.PaymentCard,
                PaymentCardProperties.VoiceAuthorizationCode, out paylinqVoiceAuthCode);

            // Retrieve cash back amount
            decimal paylinqCashBackAmount = 0;
            // Cash back is added to amount before the conversion to cents, and is reported back
            // separately as CashBackAmount.
            PaymentProperty.GetPropertyValue(requestPropertyTable, GenericNamespace.PaymentCard,
                PaymentCardProperties.CashBackAmount, out paylinqCashBackAmount);

            // Retrieve Currency code
            string paylinqCurrencyCode = string.Empty;
            // Currency is not sent to the terminal either. It is copied into the approved response
            // unchanged.
            PaymentProperty.GetPropertyValue(requestPropertyTable, GenericNamespace.TransactionData,
                TransactionDataProperties.CurrencyCode, out paylinqCurrencyCode);

            // Retrieve terminal ID
            string paylinqTerminalId = string.Empty;
            // The terminal ID is passed to CRDBPurchase as read, whether or not it was present.
            PaymentProperty.GetPropertyValue(requestPropertyTable, GenericNamespace.TransactionData,
                TransactionDataProperties.TerminalId, out paylinqTerminalId);

            // Generate PAYLinq Transaction number
            int paylinqTransactionNum = GenerateTransNumber();

            // Retrieve Renvolia settings
            string svrIP;
            int svrPrt;
            string mirenoLoc;
            string Cashier;
            // Host settings come from the merchant account properties carried in the same request.
            // A false result stops here, before a clsIxtaLin is created.
            if (!GetRenvoliaSettings(request, out svrIP, out svrPrt, out mirenoLoc, out Cashier))
            {
                NetTracer.Error("Missing Renvolia Setting property");
                errors.Add(new PaymentError(ErrorCode.InvalidRequest, "Invalid Renvolia Settings"));
                response.Errors = errors.ToArray();
                return response;
            }

            // Amount to Authorize in cents, including cash back
            int paylinqAmount = (int)((paylinqCashBackAmount + amount) * 100);

            // Make PAYLinq call-out to process requested transaction
            // Create instance of clsIxtaLin and initialize comm settings
            clsIxtaLin paylinq = new clsIxtaLin(svrIP, svrPrt);
            // Pass the parameter to the PAYLinq to perform the purchase transaction
            paylinq.CRDBPurchase(string.IsNullOrEmpty(Cashier) ? "NA" : Cashier,
                mirenoLoc, paylinqTerminalId, paylinqTransactionNum, Math.Abs(paylinqAmount));

            // Retrieve Renvolia response details
            string retStatus = paylinq.TransRespCode;
            // Example of the amount sent above: an amount of 12.34 with cash back of 5.00 gives
            // 17.34 * 100 = 1734 cents. The cast drops any fraction of a cent, so 12.345 becomes
            // 1234. Math.Abs sends a negative total as its positive value. The explicit
            // decimal-to-int cast throws OverflowException if the cent value exceeds the Int32
            // range. TransVerbiage is only used on decline, as the provider message and the error
            // text.
            string retText = paylinq.TransVerbiage;

            // Parsed response status
            if (retStatus == "0")
            {
                // Retrieve PAYLinq details on the transaction
                string paylinqApprovalCode = paylinq.ProviderTransId;
                // Status "0" is the only approved value; any other code, including null, takes the
                // declined branch. The approval code comes from ProviderTransId, while
                // ProviderTransactionId further down is filled from PAYLinqTransId.
                string paylinqCardTypeUsed = paylinq.CardTypeUsed;
                string paylinqCardNumber = paylinq.TransCardNo;
                string paylinqCardCode = paylinq.CardCode;
                // ProcessedAmount is read as cents, so "1250" becomes 12.50. A null, empty or
                // non-numeric value falls back to the requested amount including cash back.
                int paylinqProcessedCents;
                decimal paylinqProcessedAmount = Int32.TryParse(paylinq.ProcessedAmount, out paylinqProcessedCents) ? ((decimal)paylinqProcessedCents) / 100 : paylinqCashBackAmount + amount;
                decimal paylinqCardBalance = 0;
                // A null or empty balance leaves 0. Otherwise the text is read as whole cents, so
                // "5000" becomes 50.00. Unlike ProcessedAmount, this uses Int32.Parse, so a
                // nonnumeric balance throws FormatException out of Authorize instead of producing
                // a response.
                if (!string.IsNullOrEmpty(paylinq.CardBalance))
                {
                    paylinqCardBalance = ((decimal)Int32.Parse(paylinq.CardBalance)) / 100;
                }

                // Approved entries all go under AuthorizationResponse. They are collected in
                // responseProperties and later wrapped as one nested property.
                tempProperty = new PaymentProperty(
                        GenericNamespace.AuthorizationResponse,
                        AuthorizationResponseProperties.AuthorizationResult, 
                        AuthorizationResult.Approved.ToString());
                responseProperties.Add(tempProperty);

                tempProperty = new PaymentProperty(
                        GenericNamespace.AuthorizationResponse,
                        AuthorizationResponseProperties.ProviderMessage, "Approved");
                responseProperties.Add(tempProperty);

                tempProperty = new PaymentProperty(
                        GenericNamespace.AuthorizationResponse,
                        AuthorizationResponseProperties.ProviderTransactionId, paylinq.PAYLinqTransId);
                responseProperties.Add(tempProperty);

                tempProperty = new PaymentProperty(
                        GenericNamespace.AuthorizationResponse,
                        AuthorizationResponseProperties.ApprovalCode, paylinqApprovalCode);
                responseProperties.Add(tempProperty);

                // AvailableBalance is 0 when the terminal returns no balance, so a zero here
                // cannot tell an empty balance from a missing one.
                tempProperty = new PaymentProperty(GenericNamespace.AuthorizationResponse, AuthorizationResponseProperties.AvailableBalance, paylinqCardBalance);
                responseProperties.Add(tempProperty);

                // Cash back is reported as it was requested, not as the terminal returned it.
                tempProperty = new PaymentProperty(GenericNamespace.AuthorizationResponse, AuthorizationResponseProperties.CashBackAmount, paylinqCashBackAmount);
                responseProperties.Add(tempProperty);

                // ApprovedAmount comes from the terminal's ProcessedAmount whenever that parses,
                // so it can differ from the requested amount plus cash back.
                tempProperty = new PaymentProperty(GenericNamespace.AuthorizationResponse, AuthorizationResponseProperties.ApprovedAmount, paylinqProcessedAmount);
                responseProperties.Add(tempProperty);

                tempProperty = new PaymentProperty(GenericNamespace.AuthorizationResponse, AuthorizationResponseProperties.CurrencyCode, paylinqCurrencyCode);
                responseProperties.Add(tempProperty);

                tempProperty = new PaymentProperty(GenericNamespace.AuthorizationResponse, AuthorizationResponseProperties.CardType, paylinqCardTypeUsed);
                responseProperties.Add(tempProperty);

                // Last4Digits, the voice code and the account type are each added only when
                // nonempty, so consumers of the response must tolerate their absence.
                if (!string.IsNullOrEmpty(paylinqCardNumber))
                {
                    tempProperty = new PaymentProperty(GenericNamespace.AuthorizationResponse, AuthorizationResponseProperties.Last4Digits, GetLastFourDigits(paylinqCardNumber));
                    responseProperties.Add(tempProperty);
                }

                if (!string.IsNullOrEmpty(paylinqVoiceAuthCode))
                {
                    tempProperty = new PaymentProperty(GenericNamespace.AuthorizationResponse, AuthorizationResponseProperties.VoiceAuthorizationCode, paylinqVoiceAuthCode);
                    responseProperties.Add(tempProperty);
                }

                if (!string.IsNullOrEmpty(paylinqCardCode))
                {
                    tempProperty = new PaymentProperty(GenericNamespace.AuthorizationResponse, AuthorizationResponseProperties.AccountType, paylinqCardCode);
                    responseProperties.Add(tempProperty);
                }

                // Assign Renvolia response code
                tempProperty = new PaymentProperty(GenericNamespace.AuthorizationResponse, AuthorizationResponseProperties.ResponseCode, retStatus);
                // On this branch ResponseCode is always "0".
                responseProperties.Add(tempProperty);
            }
            else
            {
                // Declined path: the result is NotAuthorized plus the raw code and text. No card,
                // amount or transaction ID properties are added.
                tempProperty = new PaymentProperty(
                        GenericNamespace.AuthorizationResponse,
                        AuthorizationResponseProperties.AuthorizationResult, 
                        AuthorizationResult.NotAuthorized.ToString());
                responseProperties.Add(tempProperty);

                // Assign Renvolia response code
                tempProperty = new PaymentProperty(GenericNamespace.AuthorizationResponse, AuthorizationResponseProperties.ResponseCode, retStatus);
                responseProperties.Add(tempProperty);

                // Assign Renvolia response message
                tempProperty = new PaymentProperty(GenericNamespace.AuthorizationResponse, AuthorizationResponseProperties.ProviderMessage, retText);
                responseProperties.Add(tempProperty);

                NetTracer.Error("Authorization declined");
                // The decline is also reported as a SystemUnavailable error carrying the terminal
                // text, so a declined response has both Properties and Errors set.
                errors.Add(new PaymentError(ErrorCode.SystemUnavailable, retText));
            }

            // Transaction Type and Date/Time
            tempProperty = new PaymentProperty(GenericNamespace.AuthorizationResponse, AuthorizationResponseProperties.TransactionType, TransactionType.Authorization.ToString());
            // Transaction type and UTC time are added on both branches, after the branch-specific
            // entries.
            responseProperties.Add(tempProperty);

            tempProperty = new PaymentProperty(GenericNamespace.AuthorizationResponse, AuthorizationResponseProperties.TransactionDateTime, DateTime.UtcNow);
            responseProperties.Add(tempProperty);

            // Convert response properties into one property with namespace
            tempProperty = new PaymentProperty(GenericNamespace.AuthorizationResponse, AuthorizationResponseProperties.Properties, responseProperties.ToArray());
            // Everything collected above is nested as a single Properties entry, so the top level
            // of the response holds only this wrapper and the connector name.
            innerProperties.Add(tempProperty);

            // Connector namespace properties
            tempProperty = new PaymentProperty(
                GenericNamespace.Connector, ConnectorProperties.ConnectorName, this.Name);
            // The connector name sits in the Connector namespace, beside the wrapper.
            innerProperties.Add(tempProperty);

            response.Properties = innerProperties.ToArray();

            // By this point every earlier failure has already returned, so Errors can only hold
            // the decline entry.
            if (errors.Count > 0)
            {
                NetTracer.Error("Errors have be found!");
                response.Errors = errors.ToArray();
            }
            NetTracer.Information("Completed");

            return response;
        }

        public Response Refund(Request request, PaymentProperty[] requiredInteractionProperties)
        {
            // Sends the requested amount back to the card through CRDBRefund, following Authorize
            // step for step. The differences: no cash back or voice code is read, the namespace is
            // RefundResponse, and no balance or account type property is added.
            NetTracer.Information("Refund Started");
            Response response = new Response();
            response.Locale = request.Locale;
            response.Properties = null;
            List<PaymentError> errors = new List<PaymentError>();
            List<PaymentProperty> innerProperties = new List<PaymentProperty>();
            List<PaymentProperty> responseProperties = new List<PaymentProperty>();
            PaymentProperty tempProperty = null;

            // Validate request
            if (request == null)
            {
                NetTracer.Error("Request object is null");
                errors.Add(new PaymentError(ErrorCode.InvalidRequest, "Invalid Request"));
                response.Errors = errors.ToArray();
                NetTracer.Information("Refund completed with error");
                return response;
            }

            // Convert properties to hashtable
            Hashtable requestPropertyTable = null;
            requestPropertyTable = PaymentProperty.ConvertToHashtable(request.Properties);

            // Retrieve transaction amount
            decimal amount = 0;
            // As in Authorize, only the amount is required; currency and terminal ID may be
            // missing.
            if (!PaymentProperty.GetPropertyValue(requestPropertyTable, GenericNamespace.TransactionData,
                TransactionDataProperties.Amount, out amount))
            {
                NetTracer.Error("Missing TransactionData.Amount property");
                errors.Add(new PaymentError(ErrorCode.InvalidRequest, "Invalid Amount"));
                response.Errors = errors.ToArray();
                return response;
            }

            // Retrieve Currency code
            string paylinqCurrencyCode = string.Empty;
            PaymentProperty.GetPropertyValue(requestPropertyTable, GenericNamespace.TransactionData,
                TransactionDataProperties.CurrencyCode, out paylinqCurrencyCode);

            // Retrieve terminal ID
            string paylinqTerminalId = string.Empty;
            PaymentProperty.GetPropertyValue(requestPropertyTable, GenericNamespace.TransactionData,
                TransactionDataProperties.TerminalId, out paylinqTerminalId);

            // Generate PAYLinq Transaction number
            int paylinqTransactionNum = GenerateTransNumber();

            // Retrieve Renvolia settings
            string svrIP;
            int svrPrt;
            string mirenoLoc;
            string Cashier;
            // A settings failure returns here, before any terminal call and without a transaction
            // wrapper in the response.
            if (!GetRenvoliaSettings(request, out svrIP, out svrPrt, out mirenoLoc, out Cashier))
            {
                NetTracer.Error("Missing Renvolia Setting property");
                errors.Add(new PaymentError(ErrorCode.InvalidRequest, "Invalid Renvolia Settings"));
                response.Errors = errors.ToArray();
                return response;
            }

            // Amount to Refund in cents
            int paylinqAmount = (int)(amount * 100);

            // Make PAYLinq call-out to process requested transaction
            // Create instance of clsIxtaLin and initialize comm settings
            clsIxtaLin paylinq = new clsIxtaLin(svrIP, svrPrt);

            // Pass the parameter to the PAYLinq to perform the refund transaction
            paylinq.CRDBRefund(string.IsNullOrEmpty(Cashier) ? "NA" : Cashier,
                mirenoLoc, paylinqTerminalId, paylinqTransactionNum, Math.Abs(paylinqAmount));

            // Retrieve Renvolia response details
            string retStatus = paylinq.TransRespCode;
            // Example of the conversion above: a refund of -25.50 gives -2550 cents, and Math.Abs
            // sends 2550, so the sign of the requested amount never reaches the terminal.
            string retText = paylinq.TransVerbiage;

            // Parsed response status
            if (retStatus == "0")
            {
                // Retrieve PAYLinq details on the transaction
                string paylinqApprovalCode = paylinq.ProviderTransId;
                // On approval, the refunded amount comes from ProcessedAmount when it parses as
                // cents. Otherwise it falls back to the requested amount, which keeps the sign the
                // request used.
                string paylinqCardTypeUsed = paylinq.CardTypeUsed;
                string paylinqCardNumber = paylinq.TransCardNo;
                string paylinqCardCode = paylinq.CardCode;
                // Cents from the terminal reply, parsed the same way as in Authorize. A
                // non-numeric value falls back to the requested amount.
                int paylinqProcessedCents;
                decimal paylinqProcessedAmount = Int32.TryParse(paylinq.ProcessedAmount, out paylinqProcessedCents) ? ((decimal)paylinqProcessedCents) / 100 : amount;
                decimal paylinqCardBalance = 0;
                if (!string.IsNullOrEmpty(paylinq.CardBalance))
                {
                    paylinqCardBalance = ((decimal)Int32.Parse(paylinq.CardBalance)) / 100;
                }

                // RefundResponse entries are built the same way as the authorization ones, with
                // the result, message, IDs, amount, currency and card type.
                tempProperty = new PaymentProperty(
                        GenericNamespace.RefundResponse,
                        RefundResponseProperties.RefundResult, 
                        RefundResult.Approved.ToString());
                responseProperties.Add(tempProperty);

                tempProperty = new PaymentProperty(
                        GenericNamespace.RefundResponse,
                        RefundResponseProperties.ProviderMessage, "Approved");
                responseProperties.Add(tempProperty);

                tempProperty = new PaymentProperty(
                        GenericNamespace.RefundResponse,
                        RefundResponseProperties.ProviderTransactionId, paylinq.PAYLinqTransId);
                responseProperties.Add(tempProperty);

                tempProperty = new PaymentProperty(
                        GenericNamespace.RefundResponse,
                        RefundResponseProperties.ApprovalCode, paylinqApprovalCode);
                responseProperties.Add(tempProperty);

                tempProperty = new PaymentProperty(
                        GenericNamespace.RefundResponse,
                        RefundResponseProperties.ApprovedAmount, paylinqProcessedAmount);
                responseProperties.Add(tempProperty);

                tempProperty = new PaymentProperty(
                        GenericNamespace.RefundResponse,
                        RefundResponseProperties.CurrencyCode, paylinqCurrencyCode);
                responseProperties.Add(tempProperty);

                tempProperty = new PaymentProperty(
                        GenericNamespace.RefundResponse,
                        RefundResponseProperties.CardType, paylinqCardTypeUsed);
                responseProperties.Add(tempProperty);

                // Last four digits are added only when the terminal returned a card number.
                if (!string.IsNullOrEmpty(paylinqCardNumber))
                {
                    tempProperty = new PaymentProperty(
                        GenericNamespace.RefundResponse,
                        RefundResponseProperties.Last4Digits, GetLastFourDigits(paylinqCardNumber));
                    responseProperties.Add(tempProperty);
                }

                // Assign Renvolia response code
                tempProperty = new PaymentProperty(GenericNamespace.RefundResponse, RefundResponseProperties.ResponseCode, retStatus);
                responseProperties.Add(tempProperty);
            }
            else
            {
                // Declined path: the result is NotRefunded plus the raw response code and the
                // terminal text.
                tempProperty = new PaymentProperty(
                        GenericNamespace.RefundResponse,
                        RefundResponseProperties.RefundResult, 
                        RefundResult.NotRefunded.ToString());
                responseProperties.Add(tempProperty);

                // Assign Renvolia response code
                tempProperty = new PaymentProperty(GenericNamespace.RefundResponse, RefundResponseProperties.ResponseCode, retStatus);
                responseProperties.Add(tempProperty);

                // Assign Renvolia response message
                tempProperty = new PaymentProperty(GenericNamespace.RefundResponse, RefundResponseProperties.ProviderMessage, retText);
                responseProperties.Add(tempProperty);

                NetTracer.Error("Refund declined");
                // As in Authorize, a decline fills both the response properties and a
                // SystemUnavailable error.
                errors.Add(new PaymentError(ErrorCode.SystemUnavailable, retText));
            }

            // Transaction Type and Date/Time
            tempProperty = new PaymentProperty(GenericNamespace.RefundResponse, RefundResponseProperties.TransactionType, TransactionType.Refund.ToString());
            // TransactionType.Refund and the UTC time are recorded on both branches.
            responseProperties.Add(tempProperty);

            tempProperty = new PaymentProperty(GenericNamespace.RefundResponse, RefundResponseProperties.TransactionDateTime, DateTime.UtcNow);
            responseProperties.Add(tempProperty);

            // Convert response properties into one property with namespace
            tempProperty = new PaymentProperty(GenericNamespace.RefundResponse, RefundResponseProperties.Properties, responseProperties.ToArray());
            // The refund entries are nested into one Properties value under RefundResponse.
            innerProperties.Add(tempProperty);

            // Connector namespace properties
            tempProperty = new PaymentProperty(
                GenericNamespace.Connector, ConnectorProperties.ConnectorName, this.Name);
            innerProperties.Add(tempProperty);

            response.Properties = innerProperties.ToArray();

            // Only a decline reaches this point with errors; earlier failures returned before any
            // properties were built.
            if (errors.Count > 0)
            {
                NetTracer.Error("Errors have be found!");
                response.Errors = errors.ToArray();
            }
            NetTracer.Information("Completed");

            return response;
        }

        public Response Void(Request request)
        {
            // Reverses an earlier transaction, identified by AuthorizationProviderTransactionId,
            // through CRDBVoid. Unlike Authorize and Refund, the amount is optional. The terminal
            // receives the provider ID of the original transaction and 0 in place of a generated
            // transaction number.
            NetTracer.Information("Void Started");
            Response response = new Response();
            response.Locale = request.Locale;
            response.Properties = null;
            List<PaymentError> errors = new List<PaymentError>();
            List<PaymentProperty> innerProperties = new List<PaymentProperty>();
            List<PaymentProperty> responseProperties = new List<PaymentProperty>();
            PaymentProperty tempProperty = null;

            // Validate request
            if (request == null)
            {
                NetTracer.Error("Request object is null");
                errors.Add(new PaymentError(ErrorCode.InvalidRequest, "Invalid Request"));
                response.Errors = errors.ToArray();
                NetTracer.Information("Void completed with error");
                return response;
            }

            // Convert properties to hashtable
            Hashtable requestPropertyTable = null;
            requestPropertyTable = PaymentProperty.ConvertToHashtable(request.Properties);

            // Retrieve transaction amount
            decimal paylinqtransAmt = 0;
            // The amount is read without checking the result, so a void goes ahead even when the
            // request carries no amount.
            PaymentProperty.GetPropertyValue(requestPropertyTable, GenericNamespace.TransactionData,
                TransactionDataProperties.Amount, out paylinqtransAmt);

            // Retrieve Currency code
            string paylinqCurrencyCode = string.Empty;
            PaymentProperty.GetPropertyValue(requestPropertyTable, GenericNamespace.TransactionData,
                TransactionDataProperties.CurrencyCode, out paylinqCurrencyCode);

            // Retrieve terminal ID
            string paylinqTerminalId = string.Empty;
            PaymentProperty.GetPropertyValue(requestPropertyTable, GenericNamespace.TransactionData,
                TransactionDataProperties.TerminalId, out paylinqTerminalId);

            // Retrieve PAYLinq Transaction ID
            string paylinqTransId = string.Empty;
            PaymentProperty.GetPropertyValue(requestPropertyTable, GenericNamespace.TransactionData, TransactionDataProperties.AuthorizationProviderTransactionId, out paylinqTransId);
            // An empty or missing provider transaction ID stops the void before the settings are
            // read or the terminal is called.
            if (string.IsNullOrEmpty(paylinqTransId))
            {
                NetTracer.Error("Missing TransactionData.AuthorizationProviderTransactionId property");
                errors.Add(new PaymentError(ErrorCode.InvalidRequest, "Invalid Renvolia Transaction ID"));
                response.Errors = errors.ToArray();
                return response;
            }

            // Retrieve Renvolia settings
            string svrIP;
            int svrPrt;
            string mirenoLoc;
            string Cashier;
            // The same settings check as in Authorize and Refund, applied only after the
            // transaction ID is known.
            if (!GetRenvoliaSettings(request, out svrIP, out svrPrt, out mirenoLoc, out Cashier))
            {
                NetTracer.Error("Missing Renvolia Setting property");
                errors.Add(new PaymentError(ErrorCode.InvalidRequest, "Invalid Renvolia Settings"));
                response.Errors = errors.ToArray();
                return response;
            }

            // Amount to Void in cents (may be zero)
            int paylinqAmount = (int)(paylinqtransAmt * 100);

            // Make PAYLinq call-out to process requested transaction
            // Create instance of clsIxtaLin and initialize comm settings
            clsIxtaLin paylinq = new clsIxtaLin(svrIP, svrPrt);

            // Pass the parameter to the PAYLinq to perform the void transaction
            paylinq.CRDBVoid(string.IsNullOrEmpty(Cashier) ? "NA" : Cashier,
                mirenoLoc, paylinqTerminalId, 0, paylinqTransId, Math.Abs(paylinqAmount));

            // Retrieve Renvolia response details
            string retStatus = paylinq.TransRespCode;
            // Example of the amount above: 0 gives 0 cents, and -10.00 becomes 1000 after
            // Math.Abs.
            string retText = paylinq.TransVerbiage;

            // Parsed response status
            if (retStatus == "0")
            {
                // On approval, only card type, provider transaction ID, currency and response code
                // are reported. A void response carries no approved amount and no last four
                // digits.
                string paylinqCardTypeUsed = paylinq.CardTypeUsed;
                decimal paylinqCardBalance = 0;
                if (!string.IsNullOrEmpty(paylinq.CardBalance))
                {
                    paylinqCardBalance = ((decimal)Int32.Parse(paylinq.CardBalance)) / 100;
                }

                // VoidResponse entries are gathered the same way as in Authorize, then nested into
                // one property further down.
                tempProperty = new PaymentProperty(
                        GenericNamespace.VoidResponse,
                        VoidResponseProperties.VoidResult,
                        VoidResult.Approved.ToString());
                responseProperties.Add(tempProperty);

                tempProperty = new PaymentProperty(
                        GenericNamespace.VoidResponse,
                        VoidResponseProperties.ProviderMessage, "Approved");
                responseProperties.Add(tempProperty);

                tempProperty = new PaymentProperty(
                        GenericNamespace.VoidResponse,
                        VoidResponseProperties.ProviderTransactionId, paylinq.PAYLinqTransId);
                responseProperties.Add(tempProperty);

                tempProperty = new PaymentProperty(
                        GenericNamespace.VoidResponse,
                        VoidResponseProperties.CurrencyCode, paylinqCurrencyCode);
                responseProperties.Add(tempProperty);

                tempProperty = new PaymentProperty(
                        GenericNamespace.VoidResponse,
                        VoidResponseProperties.CardType, paylinqCardTypeUsed);
                responseProperties.Add(tempProperty);

                // Assign Renvolia response code
                tempProperty = new PaymentProperty(GenericNamespace.VoidResponse, VoidResponseProperties.ResponseCode, retStatus);
                responseProperties.Add(tempProperty);
            }
            else
            {
                // Declined path: the result is NotVoided plus the raw code and terminal text.
                tempProperty = new PaymentProperty(
                        GenericNamespace.VoidResponse,
                        VoidResponseProperties.VoidResult,
                        VoidResult.NotVoided.ToString());
                responseProperties.Add(tempProperty);

                // Assign Renvolia response code
                tempProperty = new PaymentProperty(GenericNamespace.VoidResponse, VoidResponseProperties.ResponseCode, retStatus);
                responseProperties.Add(tempProperty);

                // Assign Renvolia response message
                tempProperty = new PaymentProperty(GenericNamespace.VoidResponse, VoidResponseProperties.ProviderMessage, retText);
                responseProperties.Add(tempProperty);

                NetTracer.Error("Void declined");
                // A declined void is also reported as a SystemUnavailable error with the terminal
                // text.
                errors.Add(new PaymentError(ErrorCode.SystemUnavailable, retText));
            }

            // Transaction Type and Date/Time
            tempProperty = new PaymentProperty(GenericNamespace.VoidResponse, VoidResponseProperties.TransactionType, TransactionType.Void.ToString());
            // TransactionType.Void and the UTC time are added on both branches.
            responseProperties.Add(tempProperty);

            tempProperty = new PaymentProperty(GenericNamespace.VoidResponse, VoidResponseProperties.TransactionDateTime, DateTime.UtcNow);
            responseProperties.Add(tempProperty);

            // Convert response properties into one property with namespace
            tempProperty = new PaymentProperty(GenericNamespace.VoidResponse, VoidResponseProperties.Properties, responseProperties.ToArray());
            // The void entries are wrapped into a single Properties value under VoidResponse.
            innerProperties.Add(tempProperty);

            // Connector namespace properties
            tempProperty = new PaymentProperty(
                GenericNamespace.Connector, ConnectorProperties.ConnectorName, this.Name);
            innerProperties.Add(tempProperty);

            response.Properties = innerProperties.ToArray();

            // Errors here can only come from a decline, since every earlier failure has already
            // returned.
            if (errors.Count > 0)
            {
                NetTracer.Error("Errors have be found!");
                response.Errors = errors.ToArray();
            }
            NetTracer.Information("Completed");

            return response;
        }

        /// <summary>
        /// Scans the raw request properties, not the hashtable, matching MerchantAccount names one
        /// at a time. It returns true only when IP and location are nonempty and the port parsed to
        /// a nonzero value; Cashier may stay empty. For example, a nonempty HostIP with HostPort
        /// 32000, HostLoc 0000 and no Cashier gives true with Cashier empty, while HostPort abc or
        /// 0 gives false.
        /// </summary>
        static bool GetRenvoliaSettings(Request request, out string SvrIP, out int SvrPrt, out string MirenoLoc, out string Cashier)
        {
            // Initialize outbound variables
            SvrIP = "";
            // Every out parameter gets a value before the scan, so each is assigned even on an
            // early return. A property that never appears keeps its empty value for the final
            // check.
            SvrPrt = 0;
            MirenoLoc = "";
            Cashier = "";

            // Retrieve properties from Request
            foreach (PaymentProperty property in request.Properties)
            {
                // When a name appears more than once, the later value overwrites the earlier one.
                if ((property.Namespace == GenericNamespace.MerchantAccount) &&
                    (property.Name == MIRENO_SVR_IP_NAME))
                {
                    SvrIP = property.StringValue;
                }
                else if ((property.Namespace == GenericNamespace.MerchantAccount) &&
                         (property.Name == MIRENO_SVR_PORT_NAME))
                {
                    // The port text must parse as an Int32. An empty or nonnumeric value returns
                    // false at once, without looking at the remaining properties.
                    if (string.IsNullOrEmpty(property.StringValue) ||
                        !Int32.TryParse(property.StringValue, out SvrPrt))
                    {
                        return false;
                    }
                }
                else if ((property.Namespace == GenericNamespace.MerchantAccount) &&
                         (property.Name == MIRENO_LOCATION_NAME))
                {
                    MirenoLoc = property.StringValue;
                }
                else if ((property.Namespace == GenericNamespace.MerchantAccount) &&
                         (property.Name == MIRENO_CASHIER_NAME))
                {
                    Cashier = property.StringValue;
                }

            }

            // Port 0 counts as missing; it is also the value left when no HostPort property was
            // present.
            if (!string.IsNullOrEmpty(SvrIP) && SvrPrt != 0 &&
                !string.IsNullOrEmpty(MirenoLoc))
            {
                return true;
            }

            return false;
        }

        // Validate property values for the primary key.
        public Response ValidateMerchantAccount(Request request)
        {
            // Checks only the settings present in the request. An empty IP, an empty location or a
            // port that does not parse each adds one ConnectorMerchantAccountSaveFailed error, and
            // all failures are reported together. A setting absent from the request is not
            // flagged, and Cashier is never checked.
            List<PaymentError> errors = new List<PaymentError>();
            Response response = new Response();
            response.Locale = request.Locale;
            response.Properties = null;

            foreach (PaymentProperty property in request.Properties)
            {
                if ((property.Namespace == GenericNamespace.MerchantAccount) && (property.Name == MIRENO_SVR_IP_NAME))
                {
                    if (string.IsNullOrEmpty(property.StringValue))
                        errors.Add(new PaymentError(ErrorCode.ConnectorMerchantAccountSaveFailed, "Invalid Renvolia host ip value"));
                }
                else if (property.Namespace == GenericNamespace.MerchantAccount && property.Name == MIRENO_SVR_PORT_NAME)
                {
                    int nResult;
                    // An empty port fails TryParse and is reported. 0 parses and passes here,
                    // although GetRenvoliaSettings later treats 0 as missing.
                    if (!int.TryParse(property.StringValue, out nResult))
                        errors.Add(new PaymentError(ErrorCode.ConnectorMerchantAccountSaveFailed, "Invalid Renvolia port value"));
                }
                else if (property.Namespace == GenericNamespace.MerchantAccount && property.Name == MIRENO_LOCATION_NAME)
                {
                    if (string.IsNullOrEmpty(property.StringValue))
                        errors.Add(new PaymentError(ErrorCode.ConnectorMerchantAccountSaveFailed, "Invalid Renvolia location value"));
                }
            }

            // With no errors, the response carries neither Properties nor Errors.
            if (errors.Count > 0)
            {
                response.Errors = errors.ToArray();
            }

            return response;
        }

        /// <summary>
        /// Builds a number of the form YY DDD SSSSS, where the last part is the second of the day
        /// (0 to 86399). From year 2022 on that no longer fits an int, so the form DDD SSSSS is used:
        /// day 45, 10:20:42 gives "045" + "37242" = 4537242.
        /// </summary>
        private int GenerateTransNumber()
        {
            int transNumber;
            JulianCalendar JulCal = new JulianCalendar();

            // Build the max value using year and day of year with milliseconds
            try
            {
                // Substring(2, 2) takes the last two digits of a four-digit year, so 2025 gives
                // 25.
                String Year = System.DateTime.Today.Year.ToString().Substring(2, 2);
                // The day of year is padded to three digits and the seconds since midnight to
                // five, so each part has a fixed width in the joined number.
                String DayOfYear = (JulCal.GetDayOfYear(System.DateTime.Today)).ToString("000");
                String HourMinSec = ((int)System.DateTime.Now.TimeOfDay.TotalSeconds).ToString("00000");

                // Int32.Parse throws OverflowException when the ten-digit string exceeds
                // 2147483647; for example 25 + 045 + 37242 gives 2504537242. That exception is
                // what selects the shorter form below.
                transNumber = Int32.Parse(Year + DayOfYear + HourMinSec);
            }
            // Build a default max value using day of year
            catch (OverflowException)
            {
                // The shorter form has at most eight digits, with 366 and 86399 giving 36686399,
                // so this parse cannot overflow. Both forms depend only on the date and the
                // second, so two calls within the same second return the same number.
                String DayOfYear = (JulCal.GetDayOfYear(System.DateTime.Today)).ToString("000");
                String HourMinSec = ((int)System.DateTime.Now.TimeOfDay.TotalSeconds).ToString("00000");

                transNumber = Int32.Parse(DayOfYear + HourMinSec);
            }
            return transNumber;
        }

        /// <summary>
        /// Returns the last four characters of the card number, or pads a shorter value on the left
        /// with asterisks: 1234567812345678 gives 5678, and 42 gives **42. Callers pass only
        /// nonempty numbers.
        /// </summary>
        static string GetLastFourDigits(string cardNumber)
        {
            if (cardNumber.Length >= 4)
            {
                return cardNumber.Substring(cardNumber.Length - 4);
            }
            else
            {
                return cardNumber.PadLeft(4, '*');
            }
        }
    }
}
